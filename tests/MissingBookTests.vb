Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects

''' <summary>Before the digitizer's setup, its books have no header table.</summary>
Public Class MissingBookTests
    Implements IDisposable

    Private ReadOnly Db As New TestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

    <Fact>
    Public Sub ReadsWithoutTheBookFailWithTheMethodAndBookName()
        Dim ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalDocumentsDAL().GetEntityObject(1))
        Assert.Equal("CLS_DigitalDocumentsDAL.GetEntityObject: No encontré la tabla de encabezado del book Digital_Documentos", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalDoctosTiposDAL().GetDocumentTiposTable())
        Assert.StartsWith("CLS_DigitalDoctosTiposDAL.GetDocumentTiposTable: No encontré", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalNotesDAL().GetDocumentNotesTable(New CLS_DigitalDocumentsInfo))
        Assert.StartsWith("CLS_DigitalNotesDAL.GetDocumentNotesTable: No encontré", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() New CLS_DigitalConfigBAL().GetEntityObject())
        Assert.StartsWith("CLS_DigitalConfigDAL.GetEntityObject: No encontré", ex.Message)
    End Sub
End Class
