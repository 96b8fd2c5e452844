Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer.AssemblyStructures

Public Class DigitalizadorTests
    Implements IDisposable

    Private ReadOnly Db As New TestDatabase

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub

    <Fact>
    Public Sub DefaultBookStructGivesTheFiveBooksWithTheirFields()
        Dim books = New CLS_Digitalizador("ValidaNet").GetDefaultBookStruct()
        Assert.Equal({"DIGITAL_Config", "DIGITAL_DoctosPadre", "DIGITAL_DoctosTipos", "DIGITAL_Documentos", "DIGITAL_Notes"}, books.Select(Function(b) b.BookInfo.Name))
        Assert.Equal({"ClavePropietario", "NoControl", "NoOrden", "NoRemision", "ClaveDocto", "ClavePadre", "FileFullName", "Observaciones"}, books(3).Template.Fields.Select(Function(f) f.FieldName))
        Assert.Equal("Dalvatix", books(0).BookInfo.ModuleName)
    End Sub
End Class
