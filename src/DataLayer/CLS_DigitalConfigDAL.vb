Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
	''' <summary>
	''' Acceso a datos del book de configuracion del digitalizador.
	''' </summary>
	Public Class CLS_DigitalConfigDAL
		''' <summary>
		''' Reads the first live row of the configuration book. Returns Nothing when the book has
		''' no live row, and throws when it has no header table.
		''' </summary>
		Public Shared Function GetEntityObject() As CLS_DigitalConfigInfo
			Try
				Dim book As New CLS_MAESTRA()
				Dim headerTable = book.GetHeaderTableName(BusinessLayer.CLS_DigitalConfigBAL.BookName)
				If String.IsNullOrEmpty(headerTable) Then
					Throw New Exception($"No encontré la tabla de encabezado del book {BusinessLayer.CLS_DigitalConfigBAL.BookName}")
				End If
				Dim strSql As String = $"select * from {headerTable} where num_doc > 0 order by num_doc;"
				Dim dtData = SqlHelper.ExecuteDatatable(strSql, book.ConnectionString)
				If dtData Is Nothing OrElse dtData.Rows.Count = 0 Then Return Nothing
				Dim row As DataRow = dtData.Rows(0)
				Dim ret As New CLS_DigitalConfigInfo
				With ret
					.Id = CInt(row(CLS_DigitalConfigInfo.FieldName.Id))
					If Not IsDBNull(row(CLS_DigitalConfigInfo.FieldName.DirectorioEntrada)) Then .DirectorioEntrada = row(CLS_DigitalConfigInfo.FieldName.DirectorioEntrada).ToString().Trim()
					If Not IsDBNull(row(CLS_DigitalConfigInfo.FieldName.FileExtension)) Then .FileExtension = row(CLS_DigitalConfigInfo.FieldName.FileExtension).ToString().Trim()
				End With
				Return ret
			Catch ex As Exception
				Throw New Exception($"CLS_DigitalConfigDAL.GetEntityObject: {ex.Message}")
			End Try
		End Function

	End Class
End Namespace
