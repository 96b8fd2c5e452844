Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer.AssemblyStructures

Public Class DigitalizadorTests
    Implements IDisposable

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
        Dim books = digitizer.GetDefaultBookStruct()
        Assert.Equal({"DIGITAL_Config", "DIGITAL_DoctosPadre", "DIGITAL_DoctosTipos", "DIGITAL_Documentos", "DIGITAL_Notes"}, books.Select(Function(b) b.BookInfo.Name))
        Assert.Equal({"ClavePropietario", "NoControl", "NoOrden", "NoRemision", "ClaveDocto", "ClavePadre", "FileFullName", "Observaciones"}, books(3).Template.Fields.Select(Function(f) f.FieldName))
        Assert.Equal("Dalvatix", books(0).BookInfo.ModuleName)
    End Sub
End Class
