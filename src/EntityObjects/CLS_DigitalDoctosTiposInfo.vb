Imports LORVAVEX.MINETRA.Satelites.ValidaNET.EntityObjects

Namespace EntityObjects
	''' <summary>
	''' A document type is identified by two folder keys: ClavePadre for the parent folder and
	''' ClaveDocto for the type's own folder.
	''' </summary>
	Public Class CLS_DigitalDoctosTiposInfo
		Private m_Id As Integer
		Private m_ClavePadre As String = ""
		Private m_ClaveDocto As String = ""
		Private m_Descripcion As String = ""
		Private m_CveEquivalencia_ERP As String = ""

		''' <summary>
		''' Identificador del tipo de documento digital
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
		''' Identificador del directorio padre donde se ubica. CuentasxCobrar, Requisiciones, Gastos, Pedidos...
		''' </summary>
		Public Property ClavePadre As String
			Get
				Return m_ClavePadre
			End Get
			Set
				m_ClavePadre = Value
			End Set
		End Property
		''' <summary>
		''' Identificador del directorio del tipo de documento. Facturas, OC, Ordenes de Compra de Clientes, Cotizacion, Factura de Importacion, etc.
		''' </summary>
		Public Property ClaveDocto As String
			Get
				Return m_ClaveDocto
			End Get
			Set
				m_ClaveDocto = Value
			End Set
		End Property
		''' <summary>
		''' Descripcion del tipo de Doco a elegir
		''' </summary>
		Public Property Descripcion As String
			Get
				Return m_Descripcion
			End Get
			Set
				m_Descripcion = Value
			End Set
		End Property
		''' <summary>
		''' Clave de Equivalencia con las claves del ERP
		''' </summary>
		Public Property CveEquivalencia_ERP As String
			Get
				Return m_CveEquivalencia_ERP
			End Get
			Set
				m_CveEquivalencia_ERP = Value
			End Set
		End Property

		Public Class FieldName
			''' <summary>
			''' Id maps to the num_doc column.
			''' </summary>
			Public Const Id As String = "num_doc"
			Public Const ClavePadre As String = "ClavePadre"
			Public Const ClaveDocto As String = "ClaveDocto"
			Public Const Descripcion As String = "Descripcion"
			''' <summary>
			''' The column is "ClaveEquivalenc", not the property name, so read rows through this
			''' constant.
			''' </summary>
			Public Const CveEquivalencia_ERP As String = "ClaveEquivalenc"
		End Class
	End Class
End Namespace
