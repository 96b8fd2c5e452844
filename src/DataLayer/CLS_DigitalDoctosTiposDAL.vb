' Reads document-type records from a header table whose name is looked up at run time. CLS_MAESTRA
' is asked for the header table of the "Digital_DoctosTipos" book, using the inherited
' ConnectionString. Each public query repeats that lookup, builds a SQL string against the
' resolved table and runs it through SqlHelper.ExecuteDatatable. The result is returned either as
' the raw DataTable or as CLS_DigitalDoctosTiposInfo objects built by the shared row mapper.
' Failures are caught, prefixed with a method label and rethrown as a new Exception carrying only
' the message text.
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects

Namespace DataLayer
Public Class CLS_DigitalDoctosTiposDAL

    Inherits CLS_BaseDataObject


#Region "Constantes"
    ''' <summary>
    ''' This value is only the key handed to GetHeaderTableName; the table actually queried is
    ''' whatever name that lookup returns.
    ''' </summary>
    Public Const BookName As String = "Digital_DoctosTipos"
#End Region


#Region "Constructores"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region


#Region "Metodos publicos"


    ''' <summary>
    ''' Returns Nothing when no row has this num_doc. If several rows match, only the first is
    ''' mapped. A missing header table name is an error rather than Nothing.
    ''' </summary>
    Public Function GetEntityObject(Id As Int32) As CLS_DigitalDoctosTiposInfo

        Dim ret As CLS_DigitalDoctosTiposInfo = Nothing

        Try
            ' Obtiene el encabezado de las series de documentos para el book
            Dim book As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim headerTable = book.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(headerTable) Then
                ' Define la instruccion para buscar los datos del encabezado
                Dim strSql As String = String.Format("Select * From {0} Where num_doc = {1}", headerTable, Id)
                ' Lee los datos del encabezado
                Dim dtData = SqlHelper.ExecuteDatatable(strSql, ConnectionString)
                If dtData IsNot Nothing AndAlso dtData.Rows.Count > 0 Then
                    ' Crea el objeto y lo lee
                    ret = GetEntityObject(dtData.Rows(0))
                End If
            Else
                ' This is thrown inside the Try, so the caller receives it with the
                ' "CLS_DigitalDoctosTiposDAL.GetEntityObject: " prefix added by the Catch below.
                Throw New Exception($"No encontré la tabla de encabezado del book {BookName}")
            End If
        Catch ex As Exception
            Dim sErr = $"CLS_DigitalDoctosTiposDAL.GetEntityObject: {ex.Message}"
            Console.WriteLine(sErr)
            ' Only the message is kept: the new exception has no InnerException, so the original
            ' exception type and stack trace are lost.
            Throw New Exception(sErr)
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Shared mapper used by both GetEntityObject(Int32) and FindBy. A Nothing row throws. The row
    ''' must contain the num_doc, ClavePadre, ClaveDocto, Descripcion and ClaveEquivalenc columns,
    ''' or the indexer throws and the error is wrapped.
    ''' </summary>
    Public Shared Function GetEntityObject(Row As DataRow) As CLS_DigitalDoctosTiposInfo

        Try
            If Row IsNot Nothing Then
                ' Crea el objeto a retornar
                Dim ret As New CLS_DigitalDoctosTiposInfo
                With ret
                    ' Lee los campos par el objeto 
                    If Not IsDBNull(Row("num_doc")) Then .Id = Row("num_doc")
                    ' No null check is needed for text columns, because DBNull.ToString() returns
                    ' an empty string, so database nulls become "".
                    .ClavePadre = Row("ClavePadre").ToString().Trim()
                    .ClaveDocto = Row("ClaveDocto").ToString().Trim()
                    .Descripcion = Row("Descripcion").ToString().Trim()
                    .CveEquivalencia_ERP = Row("ClaveEquivalenc").ToString().Trim()
                End With

                ' Retorna los datos al usuario/cliente
                Return ret
            Else
                Throw New Exception("No recibí el parámetro correctamente.")
            End If
        Catch ex As Exception
            Dim sErr = $"CLS_DigitalDoctosTiposDAL.GetEntityObject: {ex.Message}"
            Console.WriteLine(sErr)
            ' When called from FindBy or GetEntityObject(Int32), the message is wrapped a second
            ' time and so carries two prefixes.
            Throw New Exception(sErr)
        End Try

    End Function


    ''' <summary>
    ''' Builds a query by example. Each property that differs from a newly constructed
    ''' CLS_DigitalDoctosTiposInfo becomes an equality condition, and the conditions are joined with
    ''' "and". Returns Nothing, not an empty list, when no rows match.
    ''' </summary>
    Public Function FindBy(DigitalDoctosTiposInfo As CLS_DigitalDoctosTiposInfo) As List(Of CLS_DigitalDoctosTiposInfo)

        Dim ret As List(Of CLS_DigitalDoctosTiposInfo) = Nothing

        Try
            ' Verifica que se haya enviado un objeto válido en el parámetro
            If DigitalDoctosTiposInfo IsNot Nothing Then
                ' Obtiene el encabezado de las series de documentos para el book
                Dim book As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
                Dim headerTable = book.GetHeaderTableName(BookName)
                ' Unlike the other methods, an empty header table name here skips the query and
                ' returns Nothing without throwing.
                If Not String.IsNullOrEmpty(headerTable) Then
                    ' Prepara la condicion de busqueda usando los datos del objeto enviado en el parámetro
                    Dim defaultObject As New CLS_DigitalDoctosTiposInfo
                    Dim search As New StringBuilder()
                    With DigitalDoctosTiposInfo
                        ' Id is compared exactly, so searching for the default Id value is
                        ' impossible, because it is treated as "not set".
                        If Not .Id = defaultObject.Id Then
                            If Not String.IsNullOrEmpty(search.ToString().Trim()) Then
                                search.Append(" and ")
                            End If
                            search.Append(String.Format("{0} = {1}", "num_doc", .Id))
                        End If
                        ' The "is it set" test trims and ignores case, but the value written into
                        ' the SQL below is the untrimmed original.
                        If Not .ClavePadre.Trim().ToUpper().Equals(defaultObject.ClavePadre.Trim().ToUpper()) Then
                            If Not String.IsNullOrEmpty(search.ToString().Trim()) Then
                                search.Append(" and ")
                            End If
                            ' Text values are passed through sqlEscape and quoted, while num_doc
                            ' is written unquoted. For example, Id = 5 and ClaveDocto = "FAC" with
                            ' everything else at its default gives "num_doc = 5 and ClaveDocto =
                            ' '…' and num_doc > 0".
                            search.Append(String.Format("{0} = '{1}'", "ClavePadre", sqlEscape(.ClavePadre)))
                        End If
                        If Not .ClaveDocto.Trim().ToUpper().Equals(defaultObject.ClaveDocto.Trim().ToUpper()) Then
                            If Not String.IsNullOrEmpty(search.ToString().Trim()) Then
                                search.Append(" and ")
                            End If
                            search.Append(String.Format("{0} = '{1}'", "ClaveDocto", sqlEscape(.ClaveDocto)))
                        End If
                        If Not .Descripcion.Trim().ToUpper().Equals(defaultObject.Descripcion.Trim().ToUpper()) Then
                            If Not String.IsNullOrEmpty(search.ToString().Trim()) Then
                                search.Append(" and ")
                            End If
                            search.Append(String.Format("{0} = '{1}'", "Descripcion", sqlEscape(.Descripcion)))
                        End If
                        If Not .CveEquivalencia_ERP.Trim().ToUpper().Equals(defaultObject.CveEquivalencia_ERP.Trim().ToUpper()) Then
                            If Not String.IsNullOrEmpty(search.ToString().Trim()) Then
                                search.Append(" and ")
                            End If
                            search.Append(String.Format("{0} = '{1}'", "ClaveEquivalenc", sqlEscape(.CveEquivalencia_ERP)))
                        End If

                    End With
                    ' "num_doc > 0" is always appended, so with no filters the clause is just
                    ' "num_doc > 0". This matches GetDocumentTiposTable.
                    If Not String.IsNullOrEmpty(search.ToString()) Then
                        search.Append(" and ")
                    End If
                    search.Append("num_doc > 0")

                    ' Define la instruccion para buscar los datos del encabezado
                    Dim strSql As String = String.Format("Select * From {0} Where {1} Order by {2};", headerTable, search.ToString(), "NUM_DOC")

                    ' Lee los datos del encabezado
                    Dim dtData = SqlHelper.ExecuteDatatable(strSql, ConnectionString)
                    If dtData IsNot Nothing AndAlso dtData.Rows.Count > 0 Then
                        ' Crea la coleccion a regresar
                        Dim myCol As New List(Of CLS_DigitalDoctosTiposInfo)
                        ' Recorre los datos para crear los objetos de retorno
                        For Each row As DataRow In dtData.Rows
                            myCol.Add(GetEntityObject(row))
                        Next
                        ' Transfiere
                        ret = myCol
                    End If
                End If
            Else
                ' The Catch below prefixes this message again, so the caller sees
                ' "CLS_DigitalDocumentsDAL.FindBy: " twice.
                Throw New Exception("CLS_DigitalDocumentsDAL.FindBy: No recibí una referencia del objeto")
            End If
        Catch ex As Exception
            Dim sErr = String.Format("CLS_DigitalDocumentsDAL.FindBy: {0}", ex.Message)
            Console.WriteLine(sErr)
            Throw New Exception(sErr)
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Returns every row with num_doc &gt; 0 as the raw DataTable, without mapping. Unlike the
    ''' other methods, it does not write errors to the console before rethrowing.
    ''' </summary>
    Public Function GetDocumentTiposTable() As DataTable
        Try
            Dim book As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim headerTable = book.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(headerTable) Then
                Dim strSql As String = $"select * from {headerTable} where num_doc > 0;"
                Return SqlHelper.ExecuteDatatable(strSql, ConnectionString)
            Else
                Throw New Exception($"No encontré la tabla de encabezado del book {BookName}")
            End If
        Catch ex As Exception
            Dim sErr As String = $"CLS_DigitalDoctosTiposDAL.GetDocumentTiposTable: {ex.Message}"
            Throw New Exception(sErr)
        End Try
    End Function


#End Region

End Class
End Namespace
