Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer.AssemblyStructures
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

''' <summary>The satellite as the host loads it, and its one-transaction setup.</summary>
Public Class ChkValidaNetTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own
    ''' TestDatabase: fresh, empty database files that CONFIG points at, and no rows left by another
    ''' test.
    ''' </summary>
    Private ReadOnly Db As New TestDatabase
    ''' <summary>
    ''' Field initializers run in declaration order, so the satellite is built after Db has already
    ''' repointed CONFIG at this test's files.
    ''' </summary>
    Private ReadOnly Satellite As New CLS_ChkValidaNet

    Public Sub New()
        ' The setup starts the installers from the working folder, where the build put their stand-in.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
    End Sub

    ''' <summary>
    ''' The working folder is set back before Db.Dispose because one test moves it into Db.Folder,
    ''' and a folder that is still the process's current directory can refuse deletion.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Db.Dispose()
    End Sub

    ''' <summary>
    ''' Reads CONFIG.EstuderConnectionString on each call, so the query always goes to the current
    ''' test's Estuder file.
    ''' </summary>
    Private Shared Function Estuder(ByVal Sql As String) As DataTable
        Return SqlHelper.ExecuteDatatable(Sql, CONFIG.EstuderConnectionString)
    End Function

    ''' <summary>
    ''' Gives menu rows, ribbon rows and procedure rows as one comma-joined string, for example
    ''' "10,6,1", so a whole before-and-after comparison is one string equality.
    ''' </summary>
    Private Shared Function Counts() As String
        Return String.Join(",", Estuder("select count(*) from dbDBFILE01").Rows(0)(0), Estuder("select count(*) from RibbonConfiguration").Rows(0)(0),
                           SqlHelper.ExecuteDatatable("select count(*) from StandIn_Procedures", CONFIG.SystemConnectionString).Rows(0)(0))
    End Function

    <Fact>
    Public Sub SatelliteListsItselfAndItsBooks()
        Assert.Equal("ValidaNet", Satellite.GetAssemblyName())
        Assert.Equal("Valida, Mide y Controla tus Facturas Recibidas.", Satellite.GetAssemblyDescription())
        Assert.StartsWith("http://", Satellite.GetAssemblyUrl())
        Assert.NotNull(Satellite.GetAssemblyIcon())
        ' Single fails if the book is missing or listed twice, and the fields that follow are
        ' compared in order.
        Dim history = Satellite.GetDefaultBookStruct().Single(Function(b) b.BookInfo.Name = "HistorialEstatusPagado")
        Assert.Equal({"Estatus", "UUID", "ComprobanteBookId", "ComprobanteId"}, history.Template.Fields.Select(Function(f) f.FieldName))
    End Sub

    <Fact>
    Public Sub SetupCommitsTheColumnMenuRibbonBooksProcedureAndFunction()
        ' One setup on empty databases, so everything asserted below must have been written and
        ' committed by it.
        Satellite.ExecuteAssemblyBookStructure()

        ' The select only succeeds if setup added BackupFrecuency to dbCONFIG99, and Single checks
        ' that exactly that one column came back.
        Assert.Single(Estuder("select BackupFrecuency from dbCONFIG99").Columns.Cast(Of DataColumn))
        Dim options = Estuder("select PARAM01 from dbDBFILE01 where ProgramCode = 'ValidaNet' and TIPO01 = 1 and ARCHIVO01 = 'ValidaNET.exe'").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToList()
        Assert.Contains("&USR &PASS AAK1", options)
        Assert.Contains("&USR &PASS DCV", options)
        Assert.Contains("&USR &PASS CEA", options)
        ' Rows(0) throws if setup did not create the group.
        Dim group = Estuder("select Id from RibbonConfiguration where Description = 'Operación Diaria'").Rows(0)(0)
        ' The join keeps only ribbon items that point at a menu option by id and carry the same
        ' description, so the count checks that ribbon and menu agree.
        Dim items = Estuder($"select R.Description from RibbonConfiguration R join dbDBFILE01 M on M.ID01 = R.MenuOptionId and M.DESCRIP01 = R.Description where R.ParentId = {group}")
        Assert.Equal(4, items.Rows.Count)
        ' GetHeaderTableName gives "" for a book that has no header table, as the rollback test
        ' shows, so any other value means the book was created.
        Assert.NotEqual("", Functions.GetHeaderTableName("HistorialEstatusPagado"))
        Assert.NotEqual("", Functions.GetHeaderTableName("DIGITAL_Documentos"))
        Dim procedure = Assert.Single(New CLS_ProceduresDbBAL().GetEntityLists("ValInterna"))
        Assert.Equal("MetodoDePago", procedure.Name)
        ' Looks up the parameters of procedure id 1, the first procedure on a fresh database, and
        ' checks both names and their order.
        Assert.Equal({"@NUMDOC", "@VAL"}, New CLS_ProgramParametersBAL().GetEntityObjectsList(1).Select(Function(p) p.Name))
        Assert.True(SqlHelper.StoreProcedureExists("fGetNumericValueString"))
    End Sub

    <Fact>
    Public Sub SecondSetupAddsNothingAndRepairsOldMenuEntries()
        ' The first setup brings the databases to the installed state, and the counts taken next
        ' are the baseline.
        Satellite.ExecuteAssemblyBookStructure()
        Dim menu As New CLS_MENU
        Dim before = Counts()
        ' Three outdated entries: wrong arguments, wrong executable, and one filed under program
        ' code eFacturas.
        menu.CreateMenuOption(1, "Vieja AAK", "", "EXE", "ValidaNET.exe", "&USR &PASS AAK", Nothing, "", "ValidaNet")
        menu.CreateMenuOption(1, "Vieja DC", "", "EXE", "Viejo.exe", "&USR &PASS DC", Nothing, "", "ValidaNet")
        menu.CreateMenuOption(1, "Vieja CEA", "", "EXE", "eFacturas.exe", "&USR &PASS CEA", Nothing, "", "eFacturas")

        Satellite.ExecuteAssemblyBookStructure()

        ' Ordering by ID01 keeps the rows in the order they were created above.
        Dim old = Estuder("select ARCHIVO01, PARAM01, ProgramCode from dbDBFILE01 where DESCRIP01 like 'Vieja%' order by ID01").Rows
        Assert.Equal({"ValidaNET.exe", "&USR &PASS AAK1", "ValidaNet"}, old(0).ItemArray)
        Assert.Equal({"ValidaNET.exe", "&USR &PASS DCV", "ValidaNet"}, old(1).ItemArray)
        ' The entry filed under eFacturas is expected back with ValidaNET.exe and the program code
        ' written as "ValidaNET".
        Assert.Equal({"ValidaNET.exe", "&USR &PASS CEA", "ValidaNET"}, old(2).ItemArray)
        Dim menuAndRibbon = before.Split(","c)
        ' With a baseline of "10,6,1" the expected string is "13,6,1": only the three hand-made
        ' menu rows are new, so the second setup inserted no menu, ribbon or procedure row.
        Assert.Equal(String.Join(",", CInt(menuAndRibbon(0)) + 3, menuAndRibbon(1), menuAndRibbon(2)), Counts())
    End Sub

    <Fact>
    Public Sub SetupWithoutTheInstallersRollsEverythingBack()
        ' An empty temporary folder as the working folder means setup cannot find the installers
        ' there; Dispose sets the folder back.
        Environment.CurrentDirectory = Db.Folder
        ' Assert.Throws(Of Exception) passes only for exactly System.Exception, not for a derived
        ' type.
        Dim ex = Assert.Throws(Of Exception)(Function() Satellite.ExecuteAssemblyBookStructure())
        Assert.StartsWith("CLS_ChkValidaNet.ExecuteAssemblyBookStructure: ", ex.Message)
        Assert.Contains("vcredist_x86.exe", ex.Message)
        ' Setup wrote to several tables before failing, and every one of them is expected empty
        ' again.
        Assert.Empty(Estuder("select * from dbDBFILE01").Rows)
        Assert.Empty(Estuder("select * from RibbonConfiguration").Rows)
        Assert.DoesNotContain("BackupFrecuency", Estuder("select * from dbCONFIG99").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal("", Functions.GetHeaderTableName("DIGITAL_Documentos"))
    End Sub

    <Fact>
    Public Sub SetupThatCannotSaveTheValidationParametersRollsBack()
        ' A parameters table without the columns that Save writes.
        SqlHelper.ExecuteNonQuery("drop table StandIn_ProgramParameters" & vbLf & "create table StandIn_ProgramParameters (Id INTEGER PRIMARY KEY, ProcedureId INTEGER)", CONFIG.SystemConnectionString)
        ' The recreated table lacks the columns that Save writes, so saving the validation
        ' parameters fails, and the message names the procedure ValInterna.
        Dim ex = Assert.Throws(Of Exception)(Function() Satellite.ExecuteAssemblyBookStructure())
        Assert.Contains("ValInterna", ex.Message)
        ' The procedure row written before the failure is rolled back as well.
        Assert.Empty(New CLS_ProceduresDbBAL().GetEntityLists("ValInterna"))
    End Sub
End Class
