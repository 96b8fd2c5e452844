''' <summary>
''' Holds one paid-status history record: status, UUID and the two comprobante ids. The nested
''' constants give each property's column name, with Id mapped to Num_Doc.
''' </summary>
Public Class CLS_HistorialEstatusPagadoInfo

#Region "propiedades"
	Public Property Id As Integer
	Public Property Estatus As String
	Public Property UUID As String
	Public Property ComprobanteBookId As Integer
	Public Property ComprobanteId As Integer
#End Region

	Public Class DataBaseFieldNames

		Public Const Id As String = "Num_Doc"
		Public Const Estatus As String = "Estatus"
		Public Const UUID As String = "UUID"
		Public Const ComprobanteBookId As String = "ComprobanteBookId"
		Public Const ComprobanteId As String = "ComprobanteId"

	End Class
End Class
