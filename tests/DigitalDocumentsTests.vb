Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer.AssemblyStructures
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects

''' <summary>The digitizer's books, set up on fresh databases, read and written through the data layer.</summary>
Public Class DigitalDocumentsTests
    Implements IDisposable

    ''' <summary>
    ''' A new instance per test means a fresh database for each test.
    ''' </summary>
    Private ReadOnly Db As New TestDatabase
    Private ReadOnly Documents As New CLS_DigitalDocumentsDAL

    Public Sub New()
        ' Every test starts with the digitizer's books created for ValidaNet but holding no rows.
        Call New CLS_Digitalizador("ValidaNet").ExecuteAssemblyBookStructure()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

    ''' <summary>
    ''' Writes a file of Size bytes and inserts it; the assert checks that Insert both returns the
    ''' new id and stores it in info.Id. All documents share owner PROV1, parent FactRecibidas and
    ''' type FAC, which the filter and listing tests rely on.
    ''' </summary>
    Private Function NewDocument(ByVal NoControl As String, ByVal FileName As String, ByVal Size As Integer) As CLS_DigitalDocumentsInfo
        Dim info As New CLS_DigitalDocumentsInfo With {.ClavePropietario = "PROV1", .NoControl = NoControl, .ClavePadre = "FactRecibidas", .ClaveDocto = "FAC", .FileFullName = Db.NewFile(FileName, Size)}
        Dim id = Documents.Insert(info)
        Assert.Equal(info.Id, id)
        Return info
    End Function

    ''' <summary>
    ''' Inserts a type row straight into the book; the ClaveEquivalenc value "ERP-" plus the code
    ''' comes back through the entity as CveEquivalencia_ERP.
    ''' </summary>
    Private Shared Sub AddType(ByVal ClavePadre As String, ByVal ClaveDocto As String, ByVal Descripcion As String)
        Functions.InsertinBook(CLS_DigitalDoctosTiposDAL.BookName, New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("ClavePadre", ClavePadre), New CLS_FieldValues("ClaveDocto", ClaveDocto),
            New CLS_FieldValues("Descripcion", Descripcion), New CLS_FieldValues("ClaveEquivalenc", "ERP-" & ClaveDocto)})
    End Sub

    <Fact>
    Public Sub DigitizerSetupAddsTheDocumentColumnsOnce()
        ' This is the second setup, since the constructor already ran one.
        Call New CLS_Digitalizador("ValidaNet").ExecuteAssemblyBookStructure()
        Dim table = New CLS_MAESTRA().GetHeaderTableName("DIGITAL_Documentos")
        Dim columns = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable($"select * from {table}", Db.SystemConnection).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToList()
        ' The last four columns must be exactly these, in this order, so a column added twice or
        ' left out would make the comparison fail.
        Assert.Equal({"Observaciones", "FileSize", "FileData", "IsChecked"}, columns.Skip(columns.Count - 4))
        Assert.All({"DIGITAL_Config", "DIGITAL_DoctosPadre", "DIGITAL_DoctosTipos", "DIGITAL_Notes"}, Sub(b) Assert.NotEqual("", Functions.GetHeaderTableName(b)))
    End Sub

    <Fact>
    Public Sub ConfigurationReadsTheLiveRow()
        Functions.InsertinBook("DIGITAL_Config", New List(Of CLS_FieldValues) From {New CLS_FieldValues("DirectorioEntrada", "/data/in"), New CLS_FieldValues("FileExtension", ".pdf")})
        Dim config = New CLS_DigitalConfigBAL().GetEntityObject()
        Assert.Equal("/data/in", config.DirectorioEntrada)
        Assert.Equal(".pdf", config.FileExtension)
    End Sub

    <Fact>
    Public Sub DocumentTypesComeBackByIdFindByAndTable()
        AddType("FactRecibidas", "FAC", "Factura")
        AddType("FactRecibidas", "OC", "Orden de compra")
        Dim tipos As New CLS_DigitalDoctosTiposDAL
        ' Ids start at 1 in a fresh book, so id 2 is the second type added.
        Assert.Equal("Orden de compra", tipos.GetEntityObject(2).Descripcion)
        ' The lower-case "fac" still finds FAC, so the match ignores case.
        Dim found = tipos.FindBy(New CLS_DigitalDoctosTiposInfo With {.ClaveDocto = "fac"})
        Assert.Equal("ERP-FAC", Assert.Single(found).CveEquivalencia_ERP)
        Assert.Equal(2, tipos.GetDocumentTiposTable().Rows.Count)
    End Sub

    <Fact>
    Public Sub DocumentsAreStoredReadUpdatedCommentedAndDeleted()
        Dim first = NewDocument("00123", "a.pdf", 1000)
        Dim second = NewDocument("456", "b.pdf", 2000)
        ' The file's bytes are stored in the database and come back byte for byte.
        Assert.Equal(IO.File.ReadAllBytes(second.FileFullName), Documents.GetDocumentFileFromDb(second))
        Assert.Equal(1000, Documents.GetDocumentFileFromDb(first).Length)

        second.NoOrden = "OC-9"
        Assert.Equal(1, Documents.Update(second))
        ' Only Id and Observaciones are set, and the leading and trailing spaces are trimmed, as
        ' the read below shows.
        Assert.Equal(1, Documents.AddComment(New CLS_DigitalDocumentsInfo With {.Id = second.Id, .Observaciones = " revisar "}))
        Dim read = Documents.GetEntityObject(second.Id)
        Assert.Equal("OC-9", read.NoOrden)
        Assert.Equal("revisar", read.Observaciones)
        Assert.Equal("456", Assert.Single(Documents.FindBy(New CLS_DigitalDocumentsInfo With {.NoOrden = "OC-9"})).NoControl)

        Assert.Equal(1, Documents.Delete(first))
        ' Deleting the same document again affects no row and returns 0.
        Assert.Equal(0, Documents.Delete(first))
        ' A default info sets no filter, so FindBy returns every document that has not been
        ' deleted.
        Assert.Equal(second.Id, Assert.Single(Documents.FindBy(New CLS_DigitalDocumentsInfo)).Id)
        ' The deleted document can still be read under its negated id.
        Assert.Equal("00123", Documents.GetEntityObject(-first.Id).NoControl)
    End Sub

    <Fact>
    Public Sub FindByFiltersOnEveryFieldThatDiffersFromTheDefault()
        NewDocument("1", "a.pdf", 10)
        NewDocument("2", "b.pdf", 10)
        ' Owner matching ignores case, so both documents match "prov1".
        Assert.Equal(2, Documents.FindBy(New CLS_DigitalDocumentsInfo With {.ClavePropietario = "prov1"}).Count)
        Assert.Single(Documents.FindBy(New CLS_DigitalDocumentsInfo With {.ClavePropietario = "PROV1", .NoControl = "2"}))
        ' When nothing matches, FindBy returns Nothing rather than an empty list.
        Assert.Null(Documents.FindBy(New CLS_DigitalDocumentsInfo With {.NoControl = "2", .ClaveDocto = "OC"}))
        Assert.Null(Documents.FindBy(New CLS_DigitalDocumentsInfo With {.Id = 99}))
    End Sub

    <Fact>
    Public Sub AttachFileReplacesTheEarlierAttachmentAndRefusesOverThreeMegabytes()
        Dim document = NewDocument("1", "a.pdf", 10)
        Dim attach As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_FileAttach
        ' The attachment key is the document id together with the program tag "@Digitalizacion".
        Dim key As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_FileAttachInfo With {.IdSec = document.Id, .ProgramSec = "@Digitalizacion"}
        Assert.Equal(document.Id, Documents.AttachFile(document))
        document.FileFullName = Db.NewFile("b.xml", 20)
        ' A second attach for the same document replaces the first, so only one stored attachment
        ' remains.
        Assert.Equal(document.Id, Documents.AttachFile(document))
        Dim stored = Assert.Single(attach.SimpleHelpFindBy(key))
        Assert.Equal("b.xml", stored.FileName)
        Assert.Equal(IO.File.ReadAllBytes(document.FileFullName), stored.FileData)

        ' 3145729 bytes is 3 × 1048576 + 1, one byte over 3 MB.
        document.FileFullName = Db.NewFile("big.pdf", 3145729)
        Dim ex = Assert.Throws(Of Exception)(Function() Documents.AttachFile(document))
        Assert.Contains("3 MB", ex.Message)
        ' The refused file leaves the earlier attachment untouched.
        Assert.Equal("b.xml", Assert.Single(attach.SimpleHelpFindBy(key)).FileName)
    End Sub

    <Fact>
    Public Sub ListingMatchesTheNumericControlNumberWithTypeAndNotes()
        AddType("FactRecibidas", "FAC", "Factura")
        Dim document = NewDocument("00123", "a.pdf", 10)
        NewDocument("12A", "b.pdf", 10)
        ' The listing compares control numbers by numeric value through fGetNumericValueString, so
        ' the function must exist before the listing runs.
        Call New CLS_DigitalDocumentsBAL().CreatefGetNumericValueString()

        ' "00123" matches the search "123" by value, and "12A" does not.
        Dim row = Documents.GetDigitalDocumentsList("PROV1", "123", "FactRecibidas").Rows.Cast(Of DataRow).Single()
        Assert.Equal("Factura", row("Descripcion"))
        Assert.False(CBool(row("HasObservaciones")))
        ' A note added for the document turns HasObservaciones on in the listing.
        Call New CLS_DigitalNotesDAL().AddNote(New CLS_DigitalDocumentsInfo With {.Id = document.Id, .ClavePropietario = "PROV1", .Observaciones = "nota"})
        Assert.True(CBool(Documents.GetDigitalDocumentsList("PROV1", "123", "FactRecibidas").Rows(0)("HasObservaciones")))

        ' A control number that is no number matches only "0" and breaks nothing.
        Assert.Equal("12A", Documents.GetDigitalDocumentsList("PROV1", "0", "FactRecibidas").Rows(0)("NoControl"))
        Documents.Delete(document)
        ' A deleted document no longer shows in the listing.
        Assert.Equal(0, Documents.GetDigitalDocumentsList("PROV1", "123", "FactRecibidas").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListingsByTypeGiveTheirRows()
        AddType("FactRecibidas", "FAC", "Factura")
        Dim document = NewDocument("77", "a.pdf", 10)
        Documents.AddComment(New CLS_DigitalDocumentsInfo With {.Id = document.Id, .Observaciones = "ok"})
        ' "077" matches the stored "77", and a comment made through AddComment counts as an
        ' observation.
        Dim byControl = Documents.GetDigitalDocumentListByTypeDoc("PROV1", "077", "FactRecibidas")
        Assert.True(CBool(byControl.Rows.Cast(Of DataRow).Single()("HasObservaciones")))
        ' This overload filters on the type code alone.
        Dim byType = Documents.GetDigitalDocumentListByTypeDoc("FAC")
        Assert.Equal("Factura", byType.Rows.Cast(Of DataRow).Single()("Descripcion"))
        Assert.Equal(0, Documents.GetDigitalDocumentListByTypeDoc("OC").Rows.Count)
    End Sub

    <Fact>
    Public Sub NotesAreListedForTheirDocumentOnly()
        Dim notes As New CLS_DigitalNotesDAL
        Dim first = NewDocument("1", "a.pdf", 10)
        Dim second = NewDocument("2", "b.pdf", 10)
        first.Observaciones = "primera"
        notes.AddNote(first)
        notes.AddNote(New CLS_DigitalDocumentsInfo With {.Id = second.Id, .ClavePropietario = "PROV1", .Observaciones = "otra"})
        ' Single checks that the note added for the second document is not listed for the first.
        Dim row = notes.GetDocumentNotesTable(first).Rows.Cast(Of DataRow).Single()
        Assert.Equal("primera", row("Observaciones"))
    End Sub

    <Fact>
    Public Sub NumericHelperIsInstalledAndAlteredAgain()
        Dim bal As New CLS_DigitalDocumentsBAL
        bal.CreatefGetNumericValueString()
        Assert.True(LORVAVEX.PROCNASA.DataAccess.SqlHelper.StoreProcedureExists("fGetNumericValueString"))
        ' A second call must not fail when the function already exists.
        bal.CreatefGetNumericValueString()
        NewDocument("0042", "a.pdf", 10)
        ' "0042" and "42" compare equal as numbers.
        Assert.Equal(1, Documents.GetDigitalDocumentsList("PROV1", "42", "FactRecibidas").Rows.Count)
    End Sub
End Class
