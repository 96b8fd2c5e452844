Imports LORVAVEX.MINETRA.Satelites.ValidaNET.BusinessLayer.AssemblyStructures
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]

''' <summary>
''' Does the host's part: points CONFIG at a data folder, signs a user in, lists the satellite, runs
''' its setup and, given a file, stores it as a digital document with a note.
''' Usage: Example.exe data-folder [file]
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 2 when the data folder is missing, 1 when the book setup throws and 0 otherwise; an
    ''' exception from the document steps is not caught here and ends the program.
    ''' </summary>
    Function Main(ByVal Args As String()) As Integer
        If Args.Length = 0 Then
            Console.WriteLine("Usage: Example.exe data-folder [file]")
            Return 2
        End If
        ' CreateDirectory also succeeds when the folder already exists, and FullName makes both
        ' database paths absolute, so they do not depend on the current directory.
        Dim folder = IO.Directory.CreateDirectory(Args(0)).FullName
        CONFIG.SystemConnectionString = "Data Source=" & IO.Path.Combine(folder, "system.db")
        CONFIG.EstuderConnectionString = "Data Source=" & IO.Path.Combine(folder, "estuder.db")
        ' The book classes read gUsuario.Login into each book's LastUser, so the login is set
        ' before GetDefaultBookStruct is called.
        gUsuario.Login = Environment.UserName

        Dim satellite As New CLS_ChkValidaNet
        Console.WriteLine($"Satellite:   {satellite.GetAssemblyName()}")
        Console.WriteLine($"Description: {satellite.GetAssemblyDescription()}")
        Console.WriteLine($"Url:         {satellite.GetAssemblyUrl()}")
        Console.WriteLine($"Icon:        {satellite.GetAssemblyIcon().Width}x{satellite.GetAssemblyIcon().Height}")
        Dim books = satellite.GetDefaultBookStruct()
        Console.WriteLine($"Books ({books.Count}): {String.Join(", ", books.Select(Function(b) b.BookInfo.Name))}")
        Try
            ' A failing setup returns 1 here, so no document is stored against books that were not
            ' set up.
            satellite.ExecuteAssemblyBookStructure()
            Console.WriteLine("Setup: committed")
        Catch ex As Exception
            Console.WriteLine($"Setup: rolled back ({ex.Message})")
            Return 1
        End Try

        If Args.Length > 1 Then
            Dim document As New CLS_DigitalDocumentsInfo With {.ClavePropietario = "DEMO", .NoControl = "1", .ClavePadre = "FactRecibidas", .ClaveDocto = "FAC", .FileFullName = IO.Path.GetFullPath(Args(1))}
            Dim documents As New CLS_DigitalDocumentsDAL
            documents.Insert(document)
            ' Observaciones is filled only after Insert and is then handed to AddNote on the same
            ' document object.
            document.Observaciones = "Stored by the example"
            Call New CLS_DigitalNotesDAL().AddNote(document)
            Console.WriteLine($"Stored document {document.Id}: {documents.GetDocumentFileFromDb(document).Length} bytes")
            Console.WriteLine("Documents of DEMO, control 1, under FactRecibidas:")
            For Each row As DataRow In documents.GetDigitalDocumentsList("DEMO", "1", "FactRecibidas").Rows
                Console.WriteLine($"  {row("NUM_DOC")}  {row("FileFullName")}  notes: {CBool(row("HasObservaciones"))}")
            Next
        End If
        Return 0
    End Function
End Module
