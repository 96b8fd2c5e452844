Imports LORVAVEX.MINETRA.Satelites.ValidaNET.DataLayer

Namespace BusinessLayer
	''' <summary>
	''' Business-layer entry point for the digital documents book.
	''' </summary>
	Public Class CLS_DigitalDocumentsBAL

		''' <summary>
		''' Installs dbo.fGetNumericValueString through CLS_DigitalDocumentsDAL.
		''' </summary>
		Public Function CreatefGetNumericValueString() As Integer
			Return New CLS_DigitalDocumentsDAL().CreatefGetNumericValueString()
		End Function

	End Class
End Namespace
