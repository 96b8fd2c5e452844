Namespace EntityObjects
	''' <summary>
	''' One digital document, plus the user's note text saved by AddNote and a selection flag for
	''' grid rows.
	''' </summary>
	Public Class CLS_DigitalDocumentsInfo
		Private m_Id As Integer
		Private m_ClavePropietario As String = ""
		Private _NoControl As String = ""
		Private _NoOrden As String = ""
		Private _NoRemision As String = ""
		Private m_ClavePadre As String = ""
		Private m_ClaveDocto As String = ""
		''' <summary>
		''' Unlike the other text fields this one has no initializer, so it starts as Nothing rather
		''' than "".
		''' </summary>
		Private _EquivalenciaErp As String
		Private m_FileFullName As String = ""
		''' <summary>
		''' FileSize is set on its own and is not derived from FileData; the two can disagree.
		''' </summary>
		Private _FileSize As Integer = 0
		''' <summary>
		''' Starts as Nothing until file content is assigned.
		''' </summary>
		Private _FileData As Byte()
		Private _Observaciones As String = ""
		Private _IsChecked As Boolean

		''' <summary>
		''' Identificador del documento
		''' </summary>
		Public Property Id() As Integer
			Get
				Return m_Id
			End Get
			Set(value As Integer)
				m_Id = value
			End Set
		End Property
		''' <summary>
		''' Cve del Proveedor o Cliente
		''' </summary>
		Public Property ClavePropietario() As String
			Get
				Return m_ClavePropietario
			End Get
			Set(value As String)
				m_ClavePropietario = value
			End Set
		End Property
		''' <summary>
		''' No Control Relacionado con su ERP
		''' </summary>
		Public Property NoControl() As String
			Get
				Return _NoControl
			End Get
			Set(value As String)
				_NoControl = value
			End Set
		End Property
		''' <summary>
		''' No Orden de Servicio, Compra, o requisicion
		''' </summary>
		Public Property NoOrden() As String
			Get
				Return _NoOrden
			End Get
			Set(value As String)
				_NoOrden = value
			End Set
		End Property
		''' <summary>
		''' No de la Remision relacionadacon el documento
		''' </summary>
		Public Property NoRemision() As String
			Get
				Return _NoRemision
			End Get
			Set(value As String)
				_NoRemision = value
			End Set
		End Property
		''' <summary>
		''' Clave jerarquica Padre
		''' </summary>
		Public Property ClavePadre() As String
			Get
				Return m_ClavePadre
			End Get
			Set(value As String)
				m_ClavePadre = value
			End Set
		End Property
		Public Property ClaveDocto() As String
			Get
				Return m_ClaveDocto
			End Get
			Set(value As String)
				m_ClaveDocto = value
			End Set
		End Property
		''' <summary>
		''' Clave del Docto en el ERP
		''' </summary>
		Public Property EquivalenciaErp() As String
			Get
				Return _EquivalenciaErp
			End Get
			Set(value As String)
				_EquivalenciaErp = value
			End Set
		End Property

		Public Property FileFullName() As String
			Get
				Return m_FileFullName
			End Get
			Set(value As String)
				m_FileFullName = value
			End Set
		End Property
		Public Property FileSize() As Integer
			Get
				Return _FileSize
			End Get
			Set(value As Integer)
				_FileSize = value
			End Set
		End Property
		Public Property FileData() As Byte()
			Get
				Return _FileData
			End Get
			Set(value As Byte())
				_FileData = value
			End Set
		End Property
		''' <summary>
		''' Observaciones capturadas por el usuario para el documento
		''' </summary>
		Public Property Observaciones() As String
			Get
				Return _Observaciones
			End Get
			Set(value As String)
				_Observaciones = value
			End Set
		End Property
		''' <summary>
		''' Propiedad que indica si el renglon esta seleccionado para hacer alguna accion, por ejemplo Borrado
		''' </summary>
		Public Property IsChecked() As Boolean
			Get
				Return _IsChecked
			End Get
			Set(value As Boolean)
				_IsChecked = value
			End Set
		End Property
		''' <summary>
		''' Column names for reading rows. EquivalenciaErp has no constant here.
		''' </summary>
		Public Class FieldName
			''' <summary>
			''' Id maps to the NUM_DOC column. The notes book stores this same value in DocumentoId.
			''' </summary>
			Public Const Id As String = "NUM_DOC"
			Public Const ClavePropietario As String = "ClavePropietario"
			Public Const NoControl As String = "NoControl"
			Public Const NoOrden As String = "NoOrden"
			Public Const NoRemision As String = "NoRemision"
			Public Const ClavePadre As String = "ClavePadre"
			Public Const ClaveDocto As String = "ClaveDocto"
			Public Const FileFullName As String = "FileFullName"
			Public Const FileSize As String = "FileSize"
			Public Const FileData As String = "FileData"
			Public Const Observaciones As String = "Observaciones"
			Public Const IsChecked As String = "IsChecked"

		End Class

	End Class
End Namespace
