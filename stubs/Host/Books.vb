' Stand-in for the host's eBook core (MINETRA CoreFoundation): its books, templates, file
' attachments, procedures and default books; not the real thing. A book is a row of the
' registry StandIn_Books (name, header table, folio counter) and a header table of its own.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
    ''' <summary>A field's name and value for a book's row.</summary>
    Public Class CLS_FieldValues
        Public Property FieldName As String
        Public Property Value As Object
        Public Property FieldType As eBook.DataLayer.ModEnums.FieldType

        Public Sub New(ByVal FieldName As String, ByVal Value As Object, ByVal FieldType As eBook.DataLayer.ModEnums.FieldType)
            Me.FieldName = FieldName
            Me.Value = Value
            Me.FieldType = FieldType
        End Sub

        Public Sub New(ByVal FieldName As String, ByVal Value As Object)
            Me.New(FieldName, Value, eBook.DataLayer.ModEnums.FieldType.STR)
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
    Public Module ModEnums
        Public Enum FieldType
            STR
            NUM
            KEY
            Clave
            Numero
        End Enum
    End Module

    Public Class CLS_MAESTRA
        Inherits CLS_BaseDataObject

        ''' <summary>The book's header table, or "" for an unknown book.</summary>
        Public Function GetHeaderTableName(ByVal BookName As String) As String
            Return Functions.GetHeaderTableName(BookName, ConnectionString)
        End Function
    End Class

    Public NotInheritable Class Functions
        Public Shared Function GetHeaderTableName(ByVal BookName As String) As String
            Return GetHeaderTableName(BookName, CONFIG.SystemConnectionString)
        End Function

        Friend Shared Function GetHeaderTableName(ByVal BookName As String, ByVal ConnectionString As String) As String
            Dim dt = SqlHelper.Query("select HeaderTable from StandIn_Books where Name = @Name", ConnectionString, {"@Name"}, {BookName})
            Return If(dt.Rows.Count > 0, dt.Rows(0)(0).ToString(), "")
        End Function

        Public Shared Function InsertinBook(ByVal BookName As String, ByVal FieldValues As List(Of CLS_FieldValues)) As Integer
            Return InsertinBook(BookName, FieldValues, Nothing, CONFIG.SystemConnectionString)
        End Function

        ''' <summary>Adds a row under the book's next folio and returns that NUM_DOC. The stand-in's books have no detail rows.</summary>
        Public Shared Function InsertinBook(ByVal BookName As String, ByVal FieldValues As List(Of CLS_FieldValues), ByVal Details As Object, ByVal ConnectionString As String) As Integer
            Dim table = HeaderTableOf(BookName, ConnectionString)
            Dim folio = CInt(SqlHelper.Query("update StandIn_Books set Folio = Folio + 1 where Name = @Name returning Folio - 1", ConnectionString, {"@Name"}, {BookName}).Rows(0)(0))
            Dim names As New List(Of String) From {"NUM_DOC", "FHA_ALTA", "FHA_CAMBIO", "USUARIO", "ULTIMOUSR"}
            Dim values As New List(Of Object) From {folio, Now, Now, gUsuario.Login, gUsuario.Login}
            For Each field In FieldValues.Where(Function(f) f.FieldType <> ModEnums.FieldType.KEY)
                names.Add(field.FieldName)
                values.Add(field.Value)
            Next
            Dim parameters = names.Select(Function(n, i) "@p" & i).ToArray()
            Dim sql = $"insert into [{table}] ([{String.Join("], [", names)}]) values ({String.Join(", ", parameters)})"
            SqlHelper.Run(sql, ConnectionString, parameters, values.ToArray(), False)
            Return folio
        End Function

        ''' <summary>Updates the book's row with that NUM_DOC; returns the rows changed.</summary>
        Public Shared Function UpdateinBook(ByVal BookName As String, ByVal FieldValues As List(Of CLS_FieldValues), ByVal Details As Object, ByVal Id As Integer, ByVal ConnectionString As String) As Integer
            Dim table = HeaderTableOf(BookName, ConnectionString)
            Dim names As New List(Of String) From {"FHA_CAMBIO", "ULTIMOUSR"}
            Dim values As New List(Of Object) From {Now, gUsuario.Login}
            For Each field In FieldValues.Where(Function(f) f.FieldType <> ModEnums.FieldType.KEY)
                names.Add(field.FieldName)
                values.Add(field.Value)
            Next
            values.Add(Id)
            Dim parameters = values.Select(Function(v, i) "@p" & i).ToArray()
            Dim sets = names.Select(Function(n, i) $"[{n}] = @p{i}")
            Dim sql = $"update [{table}] set {String.Join(", ", sets)} where NUM_DOC = @p{names.Count}"
            Return CInt(SqlHelper.Run(sql, ConnectionString, parameters, values.ToArray(), False))
        End Function

        Private Shared Function HeaderTableOf(ByVal BookName As String, ByVal ConnectionString As String) As String
            Dim table = GetHeaderTableName(BookName, ConnectionString)
            If table = "" Then Throw New Exception($"No existe el book {BookName}")
            Return table
        End Function

        ''' <summary>Creates the book's header table and registers it, or adds the fields it lacks.</summary>
        Friend Shared Function CreateOrUpdateBook(ByVal Book As BusinessLayer.CLS_BookStructure, ByVal ConnectionString As String) As Boolean
            Dim table = GetHeaderTableName(Book.BookInfo.Name, ConnectionString)
            Dim fields = If(Book.Template.Fields, New BusinessLayer.CLS_Template_Field_Collection)
            Dim columns = fields.Select(Function(f) $"[{f.FieldName}] " & If(String.Equals(f.FieldType, "NUMERO", StringComparison.OrdinalIgnoreCase), "NUMERIC", "TEXT COLLATE NOCASE"))
            If table = "" Then
                table = "ENC_" & Book.BookInfo.Name
                Dim standard = "CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, CVE_BLOQ INTEGER DEFAULT 0, NUM_DOC INTEGER, FHA_ALTA TEXT, FHA_CAMBIO TEXT, USUARIO TEXT COLLATE NOCASE, ULTIMOUSR TEXT COLLATE NOCASE, ACTUALIZADO INTEGER DEFAULT 0, NUMDOCPADRE INTEGER DEFAULT 0, BLQPADRE INTEGER DEFAULT 0, CONT_ENC INTEGER DEFAULT 0"
                SqlHelper.Run($"create table [{table}] ({String.Join(", ", {standard}.Concat(columns))})", ConnectionString, Nothing, Nothing, False)
                SqlHelper.Run("insert into StandIn_Books (Name, HeaderTable, Folio) values (@Name, @Table, @Folio)", ConnectionString, {"@Name", "@Table", "@Folio"}, {Book.BookInfo.Name, table, Math.Max(Book.BookInfo.InitialFolio, 1)}, False)
                Return True
            End If
            Dim existing = SqlHelper.Query($"select name from pragma_table_info('{table}')", ConnectionString, Nothing, Nothing).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString().ToUpper()).ToList()
            For Each column In columns.Where(Function(c) Not existing.Contains(c.Substring(1, c.IndexOf("]"c) - 1).ToUpper()))
                SqlHelper.Run($"alter table [{table}] add {column}", ConnectionString, Nothing, Nothing, False)
            Next
            Return False
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
    Public Class CLS_BookInfo
        Public Enum eStatus
            Active
        End Enum
        Public Property ActualFolio As Integer
        Public Property InitialFolio As Integer
        Public Property LastUser As String
        Public Property Name As String
        Public Property Description As String
        Public Property Status As eStatus
        Public Property IsForModule As Boolean
        Public Property ModuleName As String
    End Class

    Public Class CLS_FileAttachInfo
        Public Property ID As Integer
        Public Property IdSec As Integer
        Public Property ProgramSec As String
        Public Property FileName As String
        Public Property FileData As Byte()
        Public Property ContentType As String
        Public Property AttachDate As DateTime
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
    ''' <summary>A satellite as the host loads it: its books are created by ExecuteAssemblyBookStructure.</summary>
    Public MustInherit Class CLS_AssemblyStructure
        Public MustOverride Function GetAssemblyDescription() As String
        Public MustOverride Function GetAssemblyName() As String
        Public MustOverride Function GetAssemblyUrl() As String
        Public MustOverride Function GetAssemblyIcon() As Drawing.Image
        Public MustOverride Function GetDefaultBookStruct() As List(Of CLS_BookStructure)

        ''' <summary>Creates each book of GetDefaultBookStruct that is not there, and adds the missing fields of those that are; returns the books created.</summary>
        Public Overridable Function ExecuteAssemblyBookStructure() As Integer
            Dim created As Integer = 0
            For Each book In GetDefaultBookStruct()
                If eBook.DataLayer.Functions.CreateOrUpdateBook(book, CONFIG.SystemConnectionString) Then created += 1
            Next
            Return created
        End Function

        ''' <summary>The host's consistency checks; the stand-in has none.</summary>
        Public Sub VerifyDataBase()
        End Sub
    End Class

    Public Class CLS_BookStructure
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property BookInfo As CLS_BookInfo
        Public ReadOnly Property Description As String
        Public ReadOnly Property Template As CLS_Template

        Public Sub New(ByVal AssemblyName As String, ByVal BookInfo As CLS_BookInfo, ByVal Description As String, ByVal Template As CLS_Template)
            Me.AssemblyName = AssemblyName
            Me.BookInfo = BookInfo
            Me.Description = Description
            Me.Template = Template
        End Sub

        ''' <summary>A book of the host with its name and no fields.</summary>
        Friend Shared Function Plain(ByVal Name As String, ByVal AssemblyName As String) As CLS_BookStructure
            Return New CLS_BookStructure(AssemblyName, New CLS_BookInfo With {.Name = Name, .Description = Name, .InitialFolio = 1, .ActualFolio = 1}, Name, New CLS_Template With {.Description = Name, .Fields = New CLS_Template_Field_Collection})
        End Function
    End Class

    Public Class CLS_Template
        Public Property Description As String
        Public Property Fields As CLS_Template_Field_Collection
        Public Property Version As String
    End Class

    Public Class CLS_Template_Field_Collection
        Inherits List(Of CLS_Template_Fields)
    End Class

    Public Class CLS_Template_Fields
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Description As String
        Public Property Documentation As String
        Public Property FieldName As String
        Public Property FieldType As String
        Public Property isMandatory As Boolean
        Public Property Length As Integer
        Public Property Letter As String
        Public Property Read_Only As Boolean
        Public Property SectionType As Char
        Public Property TabIndex As Integer
        Public Property Width As Integer
    End Class

    ''' <summary>Files attached to a program's record, kept in StandIn_FileAttach.</summary>
    Public Class CLS_FileAttach
        Public Function SimpleHelpFindBy(ByVal Info As CLS_FileAttachInfo) As List(Of CLS_FileAttachInfo)
            Dim dt = SqlHelper.Query("select * from StandIn_FileAttach where IdSec = @IdSec and ProgramSec = @ProgramSec order by ID", CONFIG.SystemConnectionString, {"@IdSec", "@ProgramSec"}, {Info.IdSec, Info.ProgramSec})
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New CLS_FileAttachInfo With {.ID = CInt(r("ID")), .IdSec = CInt(r("IdSec")), .ProgramSec = r("ProgramSec").ToString(), .FileName = r("FileName").ToString(), .FileData = TryCast(r("FileData"), Byte()), .ContentType = r("ContentType").ToString(), .AttachDate = CDate(r("AttachDate"))}).ToList()
        End Function

        Public Sub Delete(ByVal Id As Integer)
            SqlHelper.Run("delete from StandIn_FileAttach where ID = @ID", CONFIG.SystemConnectionString, {"@ID"}, {Id}, False)
        End Sub

        Public Function Save(ByVal Info As CLS_FileAttachInfo) As Integer
            Dim dt = SqlHelper.Query("insert into StandIn_FileAttach (IdSec, ProgramSec, FileName, FileData, ContentType, AttachDate) values (@IdSec, @ProgramSec, @FileName, @FileData, @ContentType, @AttachDate) returning ID", CONFIG.SystemConnectionString,
                {"@IdSec", "@ProgramSec", "@FileName", "@FileData", "@ContentType", "@AttachDate"}, {Info.IdSec, Info.ProgramSec, Info.FileName, Info.FileData, Info.ContentType, Info.AttachDate})
            Return CInt(dt.Rows(0)(0))
        End Function
    End Class

    Public Class CLS_Book
    End Class

    ''' <summary>The host's reports; the stand-in has none, so no code has an Id.</summary>
    Public Class CLS_ReportBAL
        Public Function GetId(ByVal Code As String) As Integer
            Return 0
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
    Public Class CLS_IntegradorConfigInfo
    End Class

    Public Class CLS_ProceduresDbInfo
        Public Property Code As String
        Public Property Description As String
        Public Property Name As String
        Public Property StoredProcedure As String
    End Class

    Public Class CLS_ProgramParametersInfo
        Public Property ProcedureId As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property FieldType As String
        Public Property Comparator As String
        Public Property DefaultValue As String
        Public Property Type As String
        Public Property EnvironmentVariable As Integer
        Public Property Mandatory As Boolean
        Public Property Read_Only As Boolean
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
    ''' <summary>The host's integrators; the stand-in has none, so no name has an Id.</summary>
    Public Class CLS_IntegradorConfigBAL
        Public Function GetId(ByVal Name As String) As Integer
            Return 0
        End Function
    End Class

    ''' <summary>Stored procedures registered with the host, kept in StandIn_Procedures.</summary>
    Public Class CLS_ProceduresDbBAL
        Public Function GetEntityLists(ByVal Code As String) As List(Of CLS_ProceduresDbInfo)
            Return Find("Code = @p", Code)
        End Function

        Public Function GetEntityObjects(ByVal Id As Integer) As CLS_ProceduresDbInfo
            Return Find("Id = @p", Id).FirstOrDefault()
        End Function

        Public Function Save(ByVal Info As CLS_ProceduresDbInfo) As Integer
            Dim dt = SqlHelper.Query("insert into StandIn_Procedures (Code, Description, Name, StoredProcedure) values (@Code, @Description, @Name, @StoredProcedure) returning Id", CONFIG.SystemConnectionString,
                {"@Code", "@Description", "@Name", "@StoredProcedure"}, {Info.Code, Info.Description, Info.Name, Info.StoredProcedure})
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>The host installs the procedure's text on SQL Server; the stand-in keeps the text.</summary>
        Public Sub UpdateBaseStoredProcedure(ByVal Info As CLS_ProceduresDbInfo)
            SqlHelper.Run("update StandIn_Procedures set StoredProcedure = @StoredProcedure where Code = @Code and Name = @Name", CONFIG.SystemConnectionString, {"@StoredProcedure", "@Code", "@Name"}, {Info.StoredProcedure, Info.Code, Info.Name}, False)
        End Sub

        Private Shared Function Find(ByVal Where As String, ByVal Value As Object) As List(Of CLS_ProceduresDbInfo)
            Dim dt = SqlHelper.Query("select * from StandIn_Procedures where " & Where & " order by Id", CONFIG.SystemConnectionString, {"@p"}, {Value})
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New CLS_ProceduresDbInfo With {.Code = r("Code").ToString(), .Description = r("Description").ToString(), .Name = r("Name").ToString(), .StoredProcedure = r("StoredProcedure").ToString()}).ToList()
        End Function
    End Class

    ''' <summary>Parameters of the registered procedures, kept in StandIn_ProgramParameters.</summary>
    Public Class CLS_ProgramParametersBAL
        Public Function Save(ByVal Info As CLS_ProgramParametersInfo) As Integer
            Dim names = {"ProcedureId", "Name", "Description", "FieldType", "Comparator", "DefaultValue", "Type", "EnvironmentVariable", "Mandatory", "Read_Only"}
            Dim values As Object() = {Info.ProcedureId, Info.Name, Info.Description, Info.FieldType, Info.Comparator, Info.DefaultValue, Info.Type, Info.EnvironmentVariable, Info.Mandatory, Info.Read_Only}
            Dim dt = SqlHelper.Query($"insert into StandIn_ProgramParameters ({String.Join(", ", names)}) values (@{String.Join(", @", names)}) returning Id", CONFIG.SystemConnectionString, names.Select(Function(n) "@" & n).ToArray(), values)
            Return CInt(dt.Rows(0)(0))
        End Function

        ''' <summary>The parameters of the procedure with this Id.</summary>
        Public Function GetEntityObjectsList(ByVal Id As Integer) As List(Of CLS_ProgramParametersInfo)
            Dim dt = SqlHelper.Query("select * from StandIn_ProgramParameters where ProcedureId = @Id order by Id", CONFIG.SystemConnectionString, {"@Id"}, {Id})
            Return dt.Rows.Cast(Of DataRow).Select(Function(r) New CLS_ProgramParametersInfo With {.ProcedureId = CInt(r("ProcedureId")), .Name = r("Name").ToString(), .Description = r("Description").ToString(), .FieldType = r("FieldType").ToString(), .Comparator = r("Comparator").ToString(), .DefaultValue = r("DefaultValue").ToString(), .Type = r("Type").ToString(), .EnvironmentVariable = CInt(r("EnvironmentVariable")), .Mandatory = CBool(r("Mandatory")), .Read_Only = CBool(r("Read_Only"))}).ToList()
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
    ' The host's default books: a book with its name, and checks that do nothing here.
    Public Class Country
        Public Shared Sub VerifyCountryData()
        End Sub
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Paises", AssemblyName)
        End Function
    End Class

    Public Class State
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Estados", AssemblyName)
        End Function
    End Class

    Public Class CLS_Currency
        Public Shared Sub VerifyData()
        End Sub
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Monedas", AssemblyName)
        End Function
    End Class

    Public Class CLS_CompaniaBAL
        Public Function GetCompanyInfoBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Companias", AssemblyName)
        End Function
    End Class

    Public Class Client
        Public Function GetClientsBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Clientes", AssemblyName)
        End Function
    End Class

    Public Class CLS_ProductBAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Productos", AssemblyName)
        End Function
    End Class

    Public Class CLS_SupplierBAL
        Public Function GetOrCreateDefaultIntegrador() As CLS_IntegradorConfigInfo
            Return New CLS_IntegradorConfigInfo
        End Function
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("Proveedores", AssemblyName)
        End Function
        Public Function GetBookStructureSupplierUsers(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("ProveedoresUsuarios", AssemblyName)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Facturak
    Public Class CLS_CuentaPagoBAL
        Public Sub GetDefaultData()
        End Sub
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("CuentasPago", AssemblyName)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Image
        Public Shared Function ConvertImageToByteArray(ByVal Image As Drawing.Image, ByVal Format As Drawing.Imaging.ImageFormat) As Byte()
            Using stream As New IO.MemoryStream
                Image.Save(stream, Format)
                Return stream.ToArray()
            End Using
        End Function
    End Class
End Namespace
