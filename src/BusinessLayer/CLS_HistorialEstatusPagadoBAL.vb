Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace BusinessLayer
	''' <summary>
	''' Book of the payment status history of the received tax receipts.
	''' </summary>
	Public Class CLS_HistorialEstatusPagadoBAL

		''' <summary>
		''' This constant is both the book's Name and its template Description.
		''' </summary>
		Public Const BookName As String = "HistorialEstatusPagado"

		''' <summary>
		''' Book structure whose fields are named by CLS_HistorialEstatusPagadoInfo.DataBaseFieldNames;
		''' the Id is the book's own Num_Doc.
		''' </summary>
		Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
			' Builds the four fields in screen order: Estatus and UUID are text of length 50, and
			' the two Ids are NUMERO of length 10. Their Coord_Y values of 0, 20, 40 and 60 become
			' tab indexes 0, 10, 20 and 30 through NewField.
			Try
				Dim myBook As New CLS_BookInfo
				With myBook
					.ActualFolio = 1
					.InitialFolio = 1
					.LastUser = gUsuario.Login
					.Name = BookName
					.Description = "Historial de Estatus Pagado"
					.Status = CLS_BookInfo.eStatus.Active
				End With

				Dim fields As New CLS_Template_Field_Collection
				fields.Add(NewField(CLS_HistorialEstatusPagadoInfo.DataBaseFieldNames.Estatus, "TEXTO", 50, 0))
				fields.Add(NewField(CLS_HistorialEstatusPagadoInfo.DataBaseFieldNames.UUID, "CLAVE", 50, 20))
				fields.Add(NewField(CLS_HistorialEstatusPagadoInfo.DataBaseFieldNames.ComprobanteBookId, "NUMERO", 10, 40))
				fields.Add(NewField(CLS_HistorialEstatusPagadoInfo.DataBaseFieldNames.ComprobanteId, "NUMERO", 10, 60))

				Dim template As New CLS_Template
				With template
					.Description = myBook.Name
					.Fields = fields
					' The template is stamped with the digitizer's TemplateVersion, so this book's
					' template carries the same version as that class.
					.Version = AssemblyStructures.CLS_Digitalizador.TemplateVersion
				End With
				Return New CLS_BookStructure(AssemblyName, myBook, "Book para almacenar el historial de estatus pagado de los comprobantes.", template)
			Catch ex As Exception
				' Any failure is rethrown as a plain Exception whose text is prefixed with this
				' class and method; only the message of the inner error is kept.
				Throw New Exception("CLS_HistorialEstatusPagadoBAL.GetBookStructure: " & ex.Message)
			End Try
		End Function

		''' <summary>
		''' Places every field at X 0 in section "E" with width 112, optional and editable, so only
		''' name, type, length and vertical position vary between fields.
		''' </summary>
		Private Shared Function NewField(ByVal FieldName As String, ByVal FieldType As String, ByVal Length As Integer, ByVal Coord_Y As Integer) As CLS_Template_Fields
			Dim field As New CLS_Template_Fields
			With field
				.Coord_X = 0
				.Coord_Y = Coord_Y
				.Description = FieldName
				.Documentation = FieldName
				.FieldName = FieldName
				.FieldType = FieldType
				.isMandatory = False
				.Length = Length
				.Letter = ""
				.Read_Only = False
				.SectionType = "E"c
				' Integer division keeps the tab order the same as the vertical order; for
				' example, Coord_Y 60 gives TabIndex 30.
				.TabIndex = Coord_Y \ 2
				.Width = 112
			End With
			Return field
		End Function

	End Class
End Namespace
