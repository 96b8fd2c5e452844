Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer.AssemblyStructures
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects

''' <summary>The digitizer before its setup: its structure, and its books not yet there.</summary>

Public Class DigitalizadorTests
    Implements IDisposable

    ''' <summary>
    ''' No setup is run here, so none of the digitizer's books exist.
    ''' </summary>
    Private ReadOnly Db As New TestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

    <Fact>
    Public Sub DigitizerListsItselfAndItsFiveBooksWithTheirFields()
        Dim digitizer As New CLS_Digitalizador("ValidaNet")
        Assert.Equal("ValidaNet", digitizer.GetAssemblyName())
        Assert.StartsWith("Complemento Digitalizador", digitizer.GetAssemblyDescription())
        Assert.StartsWith("http://", digitizer.GetAssemblyUrl())
        Assert.NotNull(digitizer.GetAssemblyIcon())
        ' Books come back in this order, so books(3) is DIGITAL_Documentos and books(0) is
        ' DIGITAL_Config.
        Dim books = digitizer.GetDefaultBookStruct()
        Assert.Equal({"DIGITAL_Config", "DIGITAL_DoctosPadre", "DIGITAL_DoctosTipos", "DIGITAL_Documentos", "DIGITAL_Notes"}, books.Select(Function(b) b.BookInfo.Name))
        Assert.Equal({"ClavePropietario", "NoControl", "NoOrden", "NoRemision", "ClaveDocto", "ClavePadre", "FileFullName", "Observaciones"}, books(3).Template.Fields.Select(Function(f) f.FieldName))
        Assert.Equal("Dalvatix", books(0).BookInfo.ModuleName)
    End Sub

    <Fact>
    Public Sub ReadsBeforeTheSetupFailWithTheMethodAndBookName()
        ' Each read fails with a message of the form class.method, a colon, and then the missing
        ' header table and the book's name.
        Dim ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalDocumentsDAL().GetEntityObject(1))
        Assert.Equal("CLS_DigitalDocumentsDAL.GetEntityObject: No encontré la tabla de encabezado del book Digital_Documentos", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalDoctosTiposDAL().GetDocumentTiposTable())
        Assert.StartsWith("CLS_DigitalDoctosTiposDAL.GetDocumentTiposTable: No encontré", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalNotesDAL().GetDocumentNotesTable(New CLS_DigitalDocumentsInfo))
        Assert.StartsWith("CLS_DigitalNotesDAL.GetDocumentNotesTable: No encontré", ex.Message)
        ' The message names CLS_DigitalConfigDAL although the call goes through the BAL, so the
        ' BAL's read reaches the DAL.
        ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalConfigBAL().GetEntityObject())
        Assert.StartsWith("CLS_DigitalConfigDAL.GetEntityObject: No encontré", ex.Message)
    End Sub
End Class
