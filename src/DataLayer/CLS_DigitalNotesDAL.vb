' Reads and writes notes attached to a digital document, stored in the Digital_Notes book.
' GetDocumentNotesTable finds the book's header table through CLS_MAESTRA, using the inherited
' connection string. It then selects that document's rows by owner key and document id. AddNote
' builds a field list from the same document object and passes it to InsertinBook. Both methods
' rethrow failures as a new exception prefixed with the method name, so the original exception
' type and stack are lost.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Namespace DataLayer
	''' <summary>
	''' Acceso a datos de las notas de los documentos digitales.
	''' </summary>
	Public Class CLS_DigitalNotesDAL
		Inherits CLS_BaseDataObject

#Region " Public Definition "
		Public Const BookName As String = "Digital_Notes"
#End Region


#Region " Public Methods "

		''' <summary>
		''' Obtiene las notas de un documento
		''' </summary>
		Public Function GetDocumentNotesTable(DigitalDocumentInfo As CLS_DigitalDocumentsInfo) As System.Data.DataTable
			Try
				Dim sqlSelect As String
				Dim oEbook As CLS_MAESTRA
				Dim tableName As String
				Dim filterClause As String
				oEbook = New CLS_MAESTRA()
				oEbook.ConnectionString = MyBase.ConnectionString
				tableName = oEbook.GetHeaderTableName(BookName)

				' Single quotes in the owner key are doubled to keep the value inside its SQL
				' literal, so O'Neil becomes O''Neil.
				filterClause = String.Format("(ClavePropietario='{0}' and DocumentoId={1})", Replace(DigitalDocumentInfo.ClavePropietario, "'", "''"), DigitalDocumentInfo.Id)
				If (Not String.IsNullOrEmpty(tableName)) Then
					' Rows with num_doc zero or negative are excluded.
					sqlSelect = String.Format("select * from {0} where (num_doc > 0) and {1};", tableName, filterClause)
					Return SqlHelper.ExecuteDatatable(sqlSelect, MyBase.ConnectionString)
				Else
					Throw New Exception(String.Format("No encontré la tabla de encabezado del book {0}", BookName))
				End If

			Catch ex As Exception
				Dim errMsg = String.Format("CLS_DigitalNotesDAL.GetDocumentNotesTable: {0}", ex.Message)
				Throw New Exception(errMsg)
			End Try
		End Function

		''' <summary>
		''' Returns the new note's NUM_DOC from InsertinBook. Nothing as the argument raises an exception rather
		''' than returning 0.
		''' </summary>
		Public Function AddNote(DigitalDocumentInfo As CLS_DigitalDocumentsInfo) As Integer
			Dim fieldValues As New List(Of CLS_FieldValues)
			Try
				If (DigitalDocumentInfo IsNot Nothing) Then
					With DigitalDocumentInfo
						fieldValues.Add(New CLS_FieldValues("ClavePropietario", .ClavePropietario, ModEnums.FieldType.Clave))
						fieldValues.Add(New CLS_FieldValues("NoControl", .NoControl))
						' The document's Id becomes the note's DocumentoId, the column
						' GetDocumentNotesTable filters on.
						fieldValues.Add(New CLS_FieldValues("DocumentoId", CStr(.Id), ModEnums.FieldType.Numero))
						fieldValues.Add(New CLS_FieldValues("Observaciones", .Observaciones))
					End With
					Return Functions.InsertinBook(BookName, fieldValues)
				Else
					Throw New Exception("No recibí los parámetros para realizar esta operación.")
				End If

			Catch ex As Exception
				Dim errMsg = String.Format("CLS_DigitalNotesDAL.AddNote: {0}", ex.Message)
				Throw New Exception(errMsg)
			End Try
		End Function

#End Region

	End Class
End Namespace
