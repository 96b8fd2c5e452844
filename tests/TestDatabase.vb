Imports LORVAVEX.PROCNASA.[GLOBAL]

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Points CONFIG at fresh database files in a temporary folder, and signs a user in.</summary>
Public Class TestDatabase
    Implements IDisposable

    ''' <summary>
    ''' The GUID in "N" format gives each instance its own folder name.
    ''' </summary>
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "validanet-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Folder is initialized first, since initializers run in declaration order.
    ''' </summary>
    Public ReadOnly Property SystemConnection As String = "Data Source=" & IO.Path.Combine(Folder, "system.db")

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        ' CONFIG and gUsuario are shared by the whole process, which is why parallel test runs are
        ' turned off for the assembly.
        CONFIG.SystemConnectionString = SystemConnection
        CONFIG.EstuderConnectionString = "Data Source=" & IO.Path.Combine(Folder, "estuder.db")
        gUsuario.Login = "tester"
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.CHKConnections = Nothing
    End Sub

    ''' <summary>A file of this folder with the given bytes.</summary>
    Public Function NewFile(ByVal Name As String, ByVal Size As Integer) As String
        Dim path = IO.Path.Combine(Folder, Name)
        ' The content depends only on Size, so files of equal size hold equal bytes.
        IO.File.WriteAllBytes(path, Enumerable.Range(0, Size).Select(Function(i) CByte(i Mod 251)).ToArray())
        Return path
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' An IOException while deleting leaves the folder behind instead of failing the test.
            IO.Directory.Delete(Folder, True)
        Catch ex As IO.IOException
        End Try
    End Sub
End Class
