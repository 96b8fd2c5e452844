' Reads and writes digitized-document records kept in an eBOOK book whose physical header table is
' looked up at run time from BookName, so no query names the table directly. Single records and
' search results are built by turning each result row into a CLS_DigitalDocumentsInfo through the
' DataRow overload of GetEntityObject. Inserts and updates go through the book's InsertinBook and
' UpdateinBook helpers, and after an insert the file's bytes are written into the FileData column
' by a separate parameterized update. Delete hides a record by negating NUM_DOC, and the search
' and list queries keep only rows with num_doc > 0. The list queries return raw DataTables joined
' to the document-type book, and one of them calls dbo.fGetNumericValueString, which
' CreatefGetNumericValueString installs or refreshes.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA

Namespace DataLayer
    ''' <summary>
    ''' Every method reaches the database through ConnectionString or the
    ''' ExecuteNonQuery/ExecuteDatatable members of CLS_BaseDataObject. Most methods catch errors
    ''' and rethrow a new Exception whose message names the method, so callers see text messages
    ''' rather than the original exception types.
    ''' </summary>
    Public Class CLS_DigitalDocumentsDAL
        Inherits CoreFoundation.CLS_BaseDataObject

        ''' <summary>
        ''' Logical book name handed to GetHeaderTableName to resolve the real header table;
        ''' changing it points every query in the class at another book.
        ''' </summary>
        Public Const BookName As String = "Digital_Documentos"

#Region "Funciones Generadoras de Objetos"
        ''' <summary>
        ''' Loads one record by NUM_DOC and returns Nothing when no row matches, so a soft-deleted
        ''' record (whose NUM_DOC is now negative) is not found by its original positive Id.
        ''' </summary>
        Public Overloads Function GetEntityObject(ByVal Id As Integer) As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo
            Dim EntityObject As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo = Nothing
            Try
                ' A CLS_MAESTRA instance sharing this object's connection string resolves the
                ' table name; an empty result is handled as a missing table below.
                Dim BD As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim HeadTableName As String = BD.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(HeadTableName) Then
                    ' Selects the header columns plus the entity fields; Id is an Integer, so the
                    ' formatted value is always a plain number.
                    Dim SQL As String = String.Format("SELECT A.[CVE_ENC],A.[CVE_BLOQ],A.[NUM_DOC],A.[FHA_ALTA],A.[FHA_CAMBIO],A.[USUARIO],A.[ULTIMOUSR],A.[ACTUALIZADO],A.[NUMDOCPADRE],A.[BLQPADRE],A.[CONT_ENC],A.[ClavePropietario],A.[NoControl],A.[NoOrden],A.[NoRemision],A.[ClaveDocto],A.[FileFullName],A.[ClavePadre],A.[Observaciones] from {0} A where A.[NUM_DOC] = {1}",
                                                      HeadTableName, Id)
                    Dim Data As DataTable = DataAccess.SqlHelper.ExecuteDatatable(SQL, Me.ConnectionString)
                    ' Only the first row is mapped; NUM_DOC is expected to identify a single
                    ' record.
                    If Data IsNot Nothing AndAlso Data.Rows.Count > 0 Then
                        EntityObject = Me.GetEntityObject(Data.Rows(0))
                    End If
                Else
                    ' This exception is caught by the Catch below and rethrown with the method
                    ' prefix added.
                    Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
                End If
            Catch ex As Exception
                ' Errors already wrapped by the DataRow overload pick up a second prefix here,
                ' e.g. "CLS_DigitalDocumentsDAL.GetEntityObject:
                ' CLS_DigitalDocumentsDAL.GetEntityObject: <message>".
                Throw New Exception(String.Format("CLS_DigitalDocumentsDAL.GetEntityObject: {0}", ex.Message))
            End Try
            Return EntityObject
        End Function

        ''' <summary>
        ''' Maps one header-table row to an entity; the row's table must contain NUM_DOC,
        ''' ClavePropietario, NoControl, NoOrden, NoRemision, ClavePadre, ClaveDocto, FileFullName
        ''' and Observaciones, or the column lookup throws.
        ''' </summary>
        Public Overloads Function GetEntityObject(ByVal Row As DataRow) As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo
            Try
                If Row IsNot Nothing Then
                    Dim EntityObject As New Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo
                    With EntityObject
                        ' A null NUM_DOC leaves ID at the value a new entity already holds instead
                        ' of failing the conversion.
                        If Not IsDBNull(Row("NUM_DOC")) Then .ID = CInt(Row("NUM_DOC"))
                        ' ToString on DBNull yields an empty string, so null text columns become
                        ' "" rather than Nothing, and Trim removes padding from fixed-width
                        ' values.
                        .ClavePropietario = Row("ClavePropietario").ToString.Trim
                        .NoControl = Row("NoControl").ToString.Trim
                        .NoOrden = Row("NoOrden").ToString.Trim
                        .NoRemision = Row("NoRemision").ToString.Trim
                        .ClavePadre = Row("ClavePadre").ToString.Trim
                        .ClaveDocto = Row("ClaveDocto").ToString.Trim
                        .FileFullName = Row("FileFullName").ToString.Trim
                        .Observaciones = Row("Observaciones").ToString.Trim
                    End With
                    Return EntityObject
                Else
                    ' A Nothing row is treated as a caller error and reported through the same
                    ' logging-and-rethrow path as other failures.
                    Throw New Exception("No recibí el parámetro correctamente.")
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(Msg)
                ' The message goes to the console before being rethrown, so it is visible even if
                ' the caller swallows the exception.
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Query-by-example search: every field of Additional that differs from a freshly
        ''' constructed entity becomes an equality filter joined with "and". Returns Nothing, not an
        ''' empty list, when nothing matches or the table name cannot be resolved.
        ''' </summary>
        Public Overloads Function FindBy(ByVal Additional As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As List(Of Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo)
            Dim FindResults As List(Of Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) = Nothing
            Try
                If Additional IsNot Nothing Then
                    ' Unlike GetEntityObject(Id), an empty table name here returns Nothing quietly
                    ' instead of throwing.
                    Dim HeadTableName As String = Functions.GetHeaderTableName(BookName)
                    If Not String.IsNullOrEmpty(HeadTableName) Then
                        ' A new instance supplies the "not set" value of each field; a field left
                        ' at that value adds no filter.
                        Dim Default_EntityObject As New Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo
                        Dim Where As New Text.StringBuilder
                        With Additional
                            ' The repeated guard adds " and " only once the builder already holds
                            ' a condition, so the first filter gets no leading connector.
                            If .ID <> Default_EntityObject.ID Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = {1}", "NUM_DOC", .ID))
                            End If
                            ' The check is trimmed and case-insensitive, but the filter uses the
                            ' untrimmed value, so "abc " differs from a blank default and is
                            ' searched as typed. Observaciones is never used as a filter.
                            If .ClavePropietario.Trim.ToUpper <> Default_EntityObject.ClavePropietario.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "ClavePropietario", Funciones.sqlEscape(.ClavePropietario)))
                            End If
                            If .NoControl.Trim.ToUpper <> Default_EntityObject.NoControl.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "NoControl", Funciones.sqlEscape(.NoControl)))
                            End If
                            If .NoOrden.Trim.ToUpper <> Default_EntityObject.NoOrden.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "NoOrden", Funciones.sqlEscape(.NoOrden)))
                            End If
                            If .NoRemision.Trim.ToUpper <> Default_EntityObject.NoRemision.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "NoRemision", Funciones.sqlEscape(.NoRemision)))
                            End If
                            If .ClavePadre.Trim.ToUpper <> Default_EntityObject.ClavePadre.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "ClavePadre", Funciones.sqlEscape(.ClavePadre)))
                            End If
                            If .ClaveDocto.Trim.ToUpper <> Default_EntityObject.ClaveDocto.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "ClaveDocto", Funciones.sqlEscape(.ClaveDocto)))
                            End If
                            If .FileFullName.Trim.ToUpper <> Default_EntityObject.FileFullName.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(Where.ToString.Trim) Then Where.Append(" and ")
                                Where.Append(String.Format("{0} = '{1}'", "FileFullName", Funciones.sqlEscape(.FileFullName)))
                            End If
                        End With
                        ' Example: with only ID 5 and NoOrden set, Where holds "NUM_DOC = 5 and
                        ' NoOrden = '<value>'" and becomes "... and num_doc > 0"; with no fields
                        ' set it is just "num_doc > 0".
                        If Not String.IsNullOrEmpty(Where.ToString) Then Where.Append(" and ")
                        ' This condition is always present, so the WHERE clause is never empty and
                        ' soft-deleted rows are excluded.
                        Where.Append("num_doc > 0")
                        ' Select * returns every column of the header table, which covers
                        ' everything GetEntityObject(Row) reads.
                        Dim SQL As String = String.Format("Select * From {0} Where {1} Order by {2};", HeadTableName, Where.ToString, "NUM_DOC")
                        Dim Data As DataTable = DataAccess.SqlHelper.ExecuteDatatable(SQL, Me.ConnectionString)
                        ' Results come back in NUM_DOC order, so the list is ordered by insertion
                        ' key.
                        If Data IsNot Nothing AndAlso Data.Rows.Count > 0 Then
                            Dim EntityObjects As New List(Of Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo)
                            Dim Row As DataRow
                            For Each Row In Data.Rows
                                EntityObjects.Add(Me.GetEntityObject(Row))
                            Next
                            FindResults = EntityObjects
                        End If
                    End If
                Else
                    Throw New Exception("CLS_DigitalDocumentsDAL.FindBy: No recibí una referencia del objeto")
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.FindBy: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
            Return FindResults
        End Function

#End Region

#Region "Funciones de modificación"

        ''' <summary>
        ''' Inserts a new record and then stores the file's contents; returns the new NUM_DOC and
        ''' also writes it into DocumentInfo.ID.
        ''' </summary>
        Public Function Insert(ByVal DocumentInfo As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As Integer
            Dim Id As Integer
            Dim FieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            Try
                If DocumentInfo IsNot Nothing Then
                    With DocumentInfo
                        ' Observaciones is not inserted here; AddComment writes it separately.
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClavePropietario", .ClavePropietario, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                        ' NoControl, NoOrden and NoRemision are strings on the entity but are
                        ' passed with FieldType.NUM, so InsertinBook receives them as numeric
                        ' fields.
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoControl", .NoControl, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUM))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoOrden", .NoOrden, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUM))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoRemision", .NoRemision, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUM))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClavePadre", .ClavePadre, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveDocto", .ClaveDocto, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FileFullName", .FileFullName, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                    End With

                    ' The Nothing argument is passed in the same position by Update.
                    Id = CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName,
                                                                FieldValues,
                                                                Nothing,
                                                                Me.ConnectionString)

                    ' The ID must be set before the next call, because InsertDocumentFileToDb
                    ' finds the row to update through DocumentInfo.ID.
                    DocumentInfo.ID = Id

                    ' Stores the file only when FileFullName points to an existing file; otherwise
                    ' the record is inserted with no file data.
                    Me.InsertDocumentFileToDb(DocumentInfo)
                    Return Id

                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.Insert: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Rewrites all entity fields except Observaciones for the record whose NUM_DOC equals
        ''' Additional.ID, and returns UpdateinBook's result unchanged.
        ''' </summary>
        Public Function Update(ByVal Additional As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As Integer
            Try
                If Additional IsNot Nothing Then
                    With Additional
                        Dim FieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                        ' The KEY field type marks NUM_DOC as the row selector; the same ID is
                        ' also passed to UpdateinBook as its own argument.
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .ID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.KEY))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClavePropietario", .ClavePropietario, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoControl", .NoControl, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUM))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoOrden", .NoOrden, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUM))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoRemision", .NoRemision, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.NUM))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClavePadre", .ClavePadre, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveDocto", .ClaveDocto, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))
                        FieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FileFullName", .FileFullName, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.STR))

                        ' The Return inside the With block exits the function; the field types
                        ' match those used by Insert.
                        Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName,
                                                                  FieldValues,
                                                                  Nothing,
                                                                  .ID,
                                                                  Me.ConnectionString)
                    End With
                Else
                    Throw New Exception("No recibí los parámetros para realizar esta operación.")
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.Update: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Reads the whole file named by FileFullName into memory and stores it in the FileData
        ''' column of the row with NUM_DOC = DocumentInfo.ID; does nothing when the name is empty or
        ''' the file does not exist.
        ''' </summary>
        Private Function InsertDocumentFileToDb(ByVal DocumentInfo As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As Integer
            ' Both tests run because And does not short-circuit; File.Exists returns False for an
            ' empty name, so the result is the same.
            If DocumentInfo.FileFullName <> String.Empty And IO.File.Exists(DocumentInfo.FileFullName) Then
                Dim BD As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim HeadTableName As String = BD.GetHeaderTableName(BookName)
                Dim Fis As New IO.FileStream(DocumentInfo.FileFullName, IO.FileMode.Open, IO.FileAccess.Read)
                ' VB array bounds are inclusive, so an upper bound of Length - 1 gives exactly
                ' Length bytes; a 1,000-byte file gives indexes 0 to 999.
                Dim FileData(CInt(Fis.Length) - 1) As Byte
                Fis.Read(FileData, 0, FileData.Length)
                Fis.Close()
                ' The table name and ID are formatted into the text, while the bytes travel as the
                ' @FileData parameter, so binary content never appears in the SQL string.
                Dim sql As String = String.Format("update {0} set {1}=@{1} where (num_doc={2})", HeadTableName, "FileData", DocumentInfo.ID)
                Dim fields As String() = New String() {"@FileData"}
                Dim Values As Object() = New Object() {FileData}
                MyBase.ExecuteNonQuery(sql, fields, Values)
            End If
        End Function
        ''' <summary>
        ''' Soft delete: NUM_DOC becomes its negative (7 becomes -7), so the num_doc &gt; 0 filters
        ''' in the search and list queries drop the row and the data stays in the table. Returns
        ''' ExecuteNonQuery's result.
        ''' </summary>
        Public Function Delete(ByVal DocumentInfo As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As Integer
            Try
                Dim BD As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim HeadTableName As String = BD.GetHeaderTableName(BookName)
                ' Only the row whose NUM_DOC equals the given ID is changed; an ID with no
                ' matching row changes nothing.
                Dim SQL As String = String.Format("update {0} set NUM_DOC = NUM_DOC * (-1) where NUM_DOC={1};", HeadTableName, DocumentInfo.ID)
                Return MyBase.ExecuteNonQuery(SQL, Nothing, Nothing)
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.Delete: {0}", ex.Message)
                Throw New Exception(Msg)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Saves only Observaciones for the record with NUM_DOC = DocumentInfo.ID, leaving the
        ''' other columns untouched; Update does not write this column.
        ''' </summary>
        Public Function AddComment(ByVal DocumentInfo As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo)
            Try
                Dim BD As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim HeadTableName As String = BD.GetHeaderTableName(BookName)
                Dim SQL As String = String.Format("update {0} set Observaciones = @Observaciones where NUM_DOC={1};", HeadTableName, DocumentInfo.ID)
                Dim fields As String() = New String() {"@Observaciones"}
                ' Observaciones must not be Nothing because Trim is called on it; the trimmed text
                ' is sent as a parameter.
                Dim Values As Object() = New Object() {DocumentInfo.Observaciones.Trim}
                Return MyBase.ExecuteNonQuery(SQL, fields, Values)
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.AddComment: {0}", ex.Message)
                Throw New Exception(Msg)
            End Try
        End Function

        Public Function AttachFile(ByVal DigitalDocumentsInfo As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As Integer
            Dim AttachInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_FileAttachInfo
            Dim AttachBL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_FileAttach
            Try
                ' The program string together with Id identifies this record's attachment in the
                ' attachment store.
                Dim program As String = "@Digitalizacion", Id As Integer = DigitalDocumentsInfo.ID, filename As String = DigitalDocumentsInfo.FileFullName
                If Id > 0 AndAlso Not String.IsNullOrEmpty(filename.Trim) Then
                    Dim fi As New IO.FileInfo(filename.Trim)
                    If fi.Exists Then
                        Dim AttachKey As Integer = 0
                        Dim InfoResults As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_FileAttachInfo)
                        AttachInfo.IdSec = Id
                        AttachInfo.ProgramSec = program
                        ' Looks up an existing attachment for this record and program; only the
                        ' first result is used.
                        InfoResults = AttachBL.SimpleHelpFindBy(AttachInfo)
                        ' AttachKey stays 0 when nothing usable is found, which selects the
                        ' plain-save branch below.
                        If InfoResults IsNot Nothing AndAlso InfoResults.Count > 0 AndAlso InfoResults(0).ID > 0 Then
                            AttachKey = InfoResults(0).ID
                        End If
                        Dim FS As New IO.FileStream(fi.FullName, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
                        Dim buffer(CInt(FS.Length) - 1) As Byte
                        FS.Read(buffer, 0, CInt(FS.Length))
                        ' 3145728 bytes is 3 × 1024 × 1024, the 3 MB limit given in the error
                        ' message; a file of exactly that size is accepted.
                        If FS.Length > 3145728 Then
                            FS.Close()
                            Throw New Exception("El archivo no puede ser mayor a 3 MB")
                        End If
                        AttachInfo.FileName = fi.Name
                        AttachInfo.FileData = buffer
                        ' ContentType receives the file extension, e.g. ".pdf", not a MIME type.
                        AttachInfo.ContentType = fi.Extension
                        AttachInfo.AttachDate = Now
                        FS.Close()
                        Dim Result As Integer = 0
                        ' An existing attachment is deleted before saving, so a record keeps one
                        ' attachment per program.
                        If AttachKey > 0 Then
                            AttachBL.Delete(AttachKey)
                            Result = AttachBL.Save(AttachInfo)
                        Else
                            Result = AttachBL.Save(AttachInfo)
                        End If
                        ' A Result of 0 or more counts as success.
                        If Result >= 0 Then
                            Return Id
                        End If
                    End If
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.Attachfile: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Lists the visible documents of one owner, control number and parent key, with each
        ''' document type's description and a HasObservaciones flag taken from the notes book. Needs
        ''' dbo.fGetNumericValueString to exist in the database.
        ''' </summary>
        Public Function GetDigitalDocumentsList(ByVal ClavePropietario As String, ByVal NoControl As String, ByVal ClavePadre As String) As DataTable
            Try
                Dim HeadTableName As String = Functions.GetHeaderTableName(BookName)
                Dim HeadTableNameDocTipos As String = Functions.GetHeaderTableName("Digital_DoctosTipos")
                Dim HeadTableNameNotas As String = Functions.GetHeaderTableName("Digital_Notes")
                Dim SQL As String = "SELECT A.[CVE_ENC],A.[CVE_BLOQ],A.[NUM_DOC],A.[FHA_ALTA],A.[FHA_CAMBIO],A.[USUARIO],A.[ULTIMOUSR],A.[ACTUALIZADO],A.[NUMDOCPADRE],A.[BLQPADRE],A.[CONT_ENC],A.[ClavePropietario],A.[NoControl],A.[NoOrden],A.[NoRemision],A.[ClaveDocto],A.[FileFullName],A.[ClavePadre],A.[Observaciones]"
                SQL += ",A.[IsChecked] "
                SQL += ",B.Descripcion "
                ' C.Notas is the number of live notes for the document; no notes (NULL through the
                ' left join) or zero gives 0, otherwise 1.
                SQL += ",(case when isnull(C.[Notas],0)=0 then CAST(0 AS BIT) else CAST(1 AS BIT) end) as HasObservaciones "
                SQL += " FROM " + HeadTableName + " A"
                ' Doubling single quotes keeps each value inside its SQL string literal, e.g.
                ' O'Neil becomes 'O''Neil'. The join also requires the type row to belong to the
                ' same ClavePadre and to be live.
                SQL += " LEFT OUTER JOIN " + HeadTableNameDocTipos + " B on (b.ClaveDocto = a.ClaveDocto and b.ClavePadre = '" + Replace(ClavePadre, "'", "''") + "' and b.num_doc > 0)"
                ' The notes are grouped by DocumentoId first, so each document joins to at most
                ' one count row and the document rows are not multiplied.
                SQL += " LEFT OUTER JOIN (select cc.DocumentoId, count(cc.DocumentoId) as Notas from " + HeadTableNameNotas + " cc where (cc.num_doc>0) group by cc.DocumentoId) C on (A.NUM_DOC=C.DocumentoId)"
                SQL += " WHERE a.ClavePropietario = '" + Replace(ClavePropietario, "'", "''") + "'"
                ' Both sides pass through dbo.fGetNumericValueString and numeric(18,0), so the
                ' stored and requested control numbers are matched by their numeric result rather
                ' than their text; a null stored value is treated as '0'.
                SQL += " AND convert(numeric(18,0),dbo.fGetNumericValueString(IsNull(a.NoControl,'0'))) = convert(numeric(18,0),dbo.fGetNumericValueString(IsNull('" + Replace(NoControl, "'", "''") + "','0')))"
                SQL += " AND a.ClavePadre = '" + Replace(ClavePadre, "'", "''") + "'"
                SQL += " AND a.ClaveDocto IS NOT NULL"
                SQL += " AND a.num_doc > 0"
                Return DataAccess.SqlHelper.ExecuteDatatable(SQL, Me.ConnectionString)
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.GetDigitalDocumentsList: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Same result shape as GetDigitalDocumentsList, but HasObservaciones comes from the
        ''' record's own Observaciones column and the notes book is not read.
        ''' </summary>
        Public Function GetDigitalDocumentListByTypeDoc(ByVal ClavePropietario As String, ByVal NoControl As String, ByVal ClavePadre As String) As DataTable
            Try
                Dim HeadTableName As String = Functions.GetHeaderTableName(BookName)
                Dim HeadTableNameDocTipos As String = Functions.GetHeaderTableName("Digital_DoctosTipos")

                Dim SQL As String = "SELECT A.[CVE_ENC],A.[CVE_BLOQ],A.[NUM_DOC],A.[FHA_ALTA],A.[FHA_CAMBIO],A.[USUARIO],A.[ULTIMOUSR],A.[ACTUALIZADO],A.[NUMDOCPADRE],A.[BLQPADRE],A.[CONT_ENC],A.[ClavePropietario],A.[NoControl],A.[NoOrden],A.[NoRemision],A.[ClaveDocto],A.[FileFullName],A.[ClavePadre],A.[Observaciones]"
                SQL += ",A.[IsChecked] "
                SQL += ",B.Descripcion "
                ' Blank-after-rtrim or NULL Observaciones gives 0; any other text gives 1.
                SQL += ",(case when rtrim(A.[Observaciones])='' or A.[Observaciones] is NULL then CAST(0 AS BIT) else CAST(1 AS BIT) end) as HasObservaciones "
                SQL += " FROM " + HeadTableName + " A"
                SQL += " LEFT OUTER JOIN " + HeadTableNameDocTipos + " B on (b.ClaveDocto = a.ClaveDocto and b.ClavePadre = '" + Replace(ClavePadre, "'", "''") + "' and b.num_doc > 0)"
                SQL += " WHERE a.ClavePropietario = '" + Replace(ClavePropietario, "'", "''") + "'"
                ' NoControl is converted directly to numeric(18,0) with no fGetNumericValueString
                ' step, so both the stored values and the argument must be text SQL Server can
                ' convert to a number.
                SQL += " AND convert(numeric(18,0),a.NoControl) = convert(numeric(18,0),'" + Replace(NoControl, "'", "''") + "')"
                SQL += " AND a.ClavePadre = '" + Replace(ClavePadre, "'", "''") + "'"
                SQL += " AND a.ClaveDocto IS NOT NULL"
                SQL += " AND a.num_doc > 0"
                Return DataAccess.SqlHelper.ExecuteDatatable(SQL, Me.ConnectionString)
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.GetDigitalDocumentsList: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Returns the bytes stored in FileData for DocumentInfo.ID, or Nothing when no row matches
        ''' or the column is null.
        ''' </summary>
        Public Function GetDocumentFileFromDb(ByVal DocumentInfo As Satelites.ValidaNET.EntityObjects.CLS_DigitalDocumentsInfo) As Byte()
            Dim doc As Byte() = Nothing
            Try
                Dim BD As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                Dim HeadTableName As String = BD.GetHeaderTableName(BookName)
                Dim campo As String = "FileData"
                Dim sql As String = String.Format("select {0} from {1} where (num_doc={2})", campo, HeadTableName, DocumentInfo.ID)
                Dim data As DataTable = MyBase.ExecuteDatatable(sql, Nothing, Nothing)
                ' The null check matters because casting DBNull to Byte() would throw.
                If data.Rows.Count > 0 AndAlso Not IsDBNull(data.Rows(0)(campo)) Then
                    Dim pdf() As Byte = CType(data.Rows(0)(campo), Byte())
                    If pdf IsNot Nothing Then
                        Return pdf
                    End If

                End If
            Catch ex As Exception
                Throw ex
            End Try
            ' Reached only when no bytes were returned above, so the result is Nothing.
            Return doc
        End Function

        ''' <summary>
        ''' Lists live documents of one document type under the fixed parent key "FactRecibidas",
        ''' with the type description and an Observaciones-based HasObservaciones flag.
        ''' </summary>
        Public Function GetDigitalDocumentListByTypeDoc(ByVal TypeDocument As String) As DataTable
            Try
                Dim HeadTableName As String = Functions.GetHeaderTableName(BookName)
                Dim HeadTableNameDocTipos As String = Functions.GetHeaderTableName("Digital_DoctosTipos")
                ' This parent key is a constant, so it is placed in the SQL without quote
                ' doubling.
                Dim ClavePadre As String = "FactRecibidas"

                Dim SQL As String = "SELECT A.[CVE_ENC],A.[CVE_BLOQ],A.[NUM_DOC],A.[FHA_ALTA],A.[FHA_CAMBIO],A.[USUARIO],A.[ULTIMOUSR],A.[ACTUALIZADO],A.[NUMDOCPADRE],A.[BLQPADRE],A.[CONT_ENC],A.[ClavePropietario],A.[NoControl],A.[NoOrden],A.[NoRemision],A.[ClaveDocto],A.[FileFullName],A.[ClavePadre],A.[Observaciones]"
                SQL += ",A.[IsChecked] "
                SQL += ",B.Descripcion "
                SQL += ",(case when rtrim(A.[Observaciones])='' or A.[Observaciones] is NULL then CAST(0 AS BIT) else CAST(1 AS BIT) end) as HasObservaciones "
                SQL += " FROM " + HeadTableName + " A"
                ' The type join matches on ClaveDocto alone, with no ClavePadre condition, so a
                ' type key defined under several parent keys yields one row per matching type.
                SQL += " LEFT OUTER JOIN " + HeadTableNameDocTipos + " B on (b.ClaveDocto = a.ClaveDocto and b.num_doc > 0)"
                SQL += " WHERE a.ClavePadre = '" + ClavePadre + "'"
                SQL += " AND a.ClaveDocto = '" + Replace(TypeDocument, "'", "''") + "'"
                SQL += " AND a.ClaveDocto IS NOT NULL"
                SQL += " AND a.num_doc > 0"
                Return DataAccess.SqlHelper.ExecuteDatatable(SQL, Me.ConnectionString)
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_DigitalDocumentsDAL.GetDigitalDocumentsList: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Installs or refreshes the SQL function dbo.fGetNumericValueString that
        ''' GetDigitalDocumentsList calls, so it can be run again safely either way.
        ''' </summary>
        Public Function CreatefGetNumericValueString() As Integer
            Try
                Dim Action As String
                ' The existence check uses the stored-procedure helper with the function's name to
                ' choose between altering and creating it.
                If DataAccess.SqlHelper.StoreProcedureExists("fGetNumericValueString") Then
                    Action = "ALTER FUNCTION"
                Else
                    Action = "CREATE FUNCTION"
                End If

                ' The script kept in the project resources starts with CREATE FUNCTION; swapping
                ' in ALTER FUNCTION lets the same script update a function that already exists.
                Dim Statement As String = My.Resources.fGetNumericValueString.Replace("CREATE FUNCTION", Action)
                ' The script runs on the system connection string from PROCNASA.GLOBAL.CONFIG, not
                ' on this object's ConnectionString. Errors are caught and discarded, and the
                ' function has no Return, so it returns 0 whether or not the script ran.
                DataAccess.SqlHelper.ExecuteNonQuery(Statement, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception

            End Try

        End Function


    End Class

End Namespace
