' Stand-in for the host's Estuder shell (MINETRA CoreFoundation): its menu, ribbon and client
' configuration; not the real thing. The menu is the table dbDBFILE01 and the ribbon the table
' RibbonConfiguration, both in the Estuder database.
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    Public Class CLS_MenuInfo
        Public Property ProgramCode As String
        Public Property ParentId As Integer
    End Class

    Public Enum EntityTypeMenu
        Ribbon
        Grupo
        CategoryItem
    End Enum

    Public Class CLS_RibbonConfigurationInfo
        Public Property Descripcion As String
        Public Property ParentId As Integer
        Public Property Order As Integer
        Public Property ItemType As EntityTypeMenu
        Public Property ProgramCode As String
        Public Property MenuOptionId As Integer
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    ''' <summary>The host's menu: items (TIPO01 = 0) and options (TIPO01 = 1) in dbDBFILE01.</summary>
    Public Class CLS_MENU
        ''' <summary>The entries of that program under that parent.</summary>
        Public Function FindBy(ByVal Info As CLS_MenuInfo) As List(Of CLS_MenuInfo)
            Dim dt = Query("select PADRE01, ProgramCode from dbDBFILE01 where ProgramCode = @ProgramCode and PADRE01 = @ParentId order by ID01", {"@ProgramCode", "@ParentId"}, {Info.ProgramCode, Info.ParentId})
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New CLS_MenuInfo With {.ParentId = CInt(r(0)), .ProgramCode = r(1).ToString()}).ToList()
        End Function

        Public Function CreateMenuItem(ByVal ParentId As Integer, ByVal Text As String, ByVal ToolTip As String, ByVal ProgramCode As String) As Integer
            Return Insert(ParentId, Text, 0, "", "", "", 0, Nothing, ProgramCode)
        End Function

        ''' <summary>An option that starts an executable with its parameters.</summary>
        Public Function CreateMenuOption(ByVal ParentId As Integer, ByVal Text As String, ByVal ToolTip As String, ByVal OptionType As String, ByVal FileName As String, ByVal Parameters As String, ByVal Image As Byte(), ByVal ShortCut As String, ByVal ProgramCode As String) As Integer
            Return Insert(ParentId, Text, 1, OptionType, FileName, Parameters, 0, Image, ProgramCode)
        End Function

        ''' <summary>An option that opens an integrator or a report by its Id.</summary>
        Public Function CreateMenuOption(ByVal ParentId As Integer, ByVal Text As String, ByVal ToolTip As String, ByVal OptionType As String, ByVal ReferenceId As Integer, ByVal Image As Byte(), ByVal ShortCut As String, ByVal ProgramCode As String) As Integer
            Return Insert(ParentId, Text, 1, OptionType, "", "", ReferenceId, Image, ProgramCode)
        End Function

        Private Shared Function Insert(ByVal ParentId As Integer, ByVal Text As String, ByVal Kind As Integer, ByVal OptionType As String, ByVal FileName As String, ByVal Parameters As String, ByVal ReferenceId As Integer, ByVal Image As Byte(), ByVal ProgramCode As String) As Integer
            Dim dt = Query("insert into dbDBFILE01 (PADRE01, DESCRIP01, TIPO01, OPCION01, ARCHIVO01, PARAM01, IDREF01, IMAGEN01, ProgramCode) values (@PADRE01, @DESCRIP01, @TIPO01, @OPCION01, @ARCHIVO01, @PARAM01, @IDREF01, @IMAGEN01, @ProgramCode) returning ID01",
                {"@PADRE01", "@DESCRIP01", "@TIPO01", "@OPCION01", "@ARCHIVO01", "@PARAM01", "@IDREF01", "@IMAGEN01", "@ProgramCode"}, {ParentId, Text, Kind, OptionType, FileName, Parameters, ReferenceId, Image, ProgramCode})
            Return CInt(dt.Rows(0)(0))
        End Function

        Friend Shared Function Query(ByVal Sql As String, ByVal Fields As String(), ByVal Values As Object()) As DataTable
            Return SqlHelper.Query(Sql, CONFIG.EstuderConnectionString, Fields, Values)
        End Function
    End Class

    ''' <summary>The host's ribbon: entries, groups and items that point at menu options.</summary>
    Public Class CLS_RibbonConfiguration
        Public Function GetSimpleTable() As DataTable
            Return CLS_MENU.Query("select Id, Description, ParentId, Orden, ItemType, ProgramCode, MenuOptionId from RibbonConfiguration order by Id", Nothing, Nothing)
        End Function

        Public Function InsertParent(ByVal Info As CLS_RibbonConfigurationInfo) As Integer
            Return InsertChild(Info)
        End Function

        Public Function InsertChild(ByVal Info As CLS_RibbonConfigurationInfo) As Integer
            Dim dt = CLS_MENU.Query("insert into RibbonConfiguration (Description, ParentId, Orden, ItemType, ProgramCode, MenuOptionId) values (@Description, @ParentId, @Orden, @ItemType, @ProgramCode, @MenuOptionId) returning Id",
                {"@Description", "@ParentId", "@Orden", "@ItemType", "@ProgramCode", "@MenuOptionId"}, {Info.Descripcion, Info.ParentId, Info.Order, CInt(Info.ItemType), Info.ProgramCode, Info.MenuOptionId})
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>The menu's options: their Id and text (Opcion).</summary>
        Public Function GetOptionMenu() As DataTable
            Return CLS_MENU.Query("select ID01 as Id, DESCRIP01 as Opcion, ProgramCode from dbDBFILE01 where TIPO01 = 1 order by ID01", Nothing, Nothing)
        End Function
    End Class

    ''' <summary>The host's client settings; the stand-in shows no background.</summary>
    Public Class CLS_ClientConfiguration
        Public Sub InstallBackgroundImage(ByVal FileName As String)
        End Sub
    End Class
End Namespace
