' Carries one digital configuration record: its id, the input directory documents are read from,
' and a file extension. The nested FieldName constants map each property to its column, with Id
' stored as num_doc.
Imports LORVAVEX.MINETRA.CoreFoundation

Namespace EntityObjects
	Public Class CLS_DigitalConfigInfo
		Private m_Id As Integer
		Private m_DirectorioEntrada As String
		Private _FileExtension As String

		''' <summary>
		''' Identificador de la configuracion
		''' </summary>
		Public Property Id As Integer
			Get
				Return m_Id
			End Get
			Set
				m_Id = Value
			End Set
		End Property
		''' <summary>
		''' Directorio Principal de donde se obtendrán los documentos
		''' </summary>
		Public Property DirectorioEntrada As String
			Get
				Return m_DirectorioEntrada
			End Get
			Set
				m_DirectorioEntrada = Value
			End Set
		End Property
		''' <summary>
		''' FileExtension starts as Nothing, like DirectorioEntrada, because neither backing field
		''' has an initial value.
		''' </summary>
		Public Property FileExtension As String
			Get
				Return _FileExtension
			End Get
			Set
				_FileExtension = value
			End Set
		End Property
		Public Class FieldName
			Public Const Id As String = "num_doc"
			Public Const DirectorioEntrada As String = "DirectorioEntrada"
			Public Const FileExtension As String = "FileExtension"
		End Class
	End Class
End Namespace
