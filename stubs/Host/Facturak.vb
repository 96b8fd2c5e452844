' Stand-in for the host's Facturak satellite; not the real thing. Each book is a book with its
' name and no fields, and each check or install does nothing.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace LORVAVEX.MINETRA.Satelites.Facturak.DataLayer
    Public Class CLS_ReceivedComprobanteDAO
        Public Sub AlterTableFieldFolioNumber()
        End Sub
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
    Public Class CLS_CertificadoBAL
        Public Sub AlterTableCertificateTable()
        End Sub
        Public Function GetCertificateBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_Certificados", AssemblyName)
        End Function
    End Class

    Public Class CLS_TipoComprobanteBAL
        Public Sub AlterTableFieldReport()
        End Sub
        Public Sub VerifyDefaultCFDTypes()
        End Sub
        Public Function GetTipoOperacionBookStructure() As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_TipoOperacion", "Facturak")
        End Function
    End Class

    Public Class CLS_PrintTemplateBAL
        Public Sub AlterTableFieldTemplate()
        End Sub
        Public Function GetPrintTemplatesBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PrintTemplates", AssemblyName)
        End Function
    End Class

    Public Class CLS_MailTemplateBAL
        Public Shared Sub VerifyDefaultTemplatesCfg()
        End Sub
        Public Function GetEmailBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_EmailTemplates", AssemblyName)
        End Function
    End Class

    Public Class CLS_ClienteBAL
        Public Shared Sub VerifyDefaultClients()
        End Sub
    End Class

    Public Class CLS_BasicReportsBAL
        Public Sub VerifyGetCFDIProcedure()
        End Sub
        Public Sub VerifyGetCFDIRecibidoProcedure()
        End Sub
    End Class

    Public Class CLS_ReceivedComprobanteBAL
        Public Sub VerifyReceivedCFDRows(ByVal Value As Boolean)
        End Sub
        Public Sub CreateRecividasDatosExtraView()
        End Sub
        Public Sub Addcolumns()
        End Sub
        Public Sub VerifySerieRECPAG()
        End Sub
        Public Sub VerificaCicloDeFirmas()
        End Sub
        Public Shared Sub VerifyMailTemplate()
        End Sub
    End Class

    Public Class CLS_PermissionBAL
        Public Sub VerifyValidaNETPermissions()
        End Sub
    End Class

    Public Class ClS_EstatusPagadoBAL
        Public Sub InstallDefaultValues()
        End Sub
        Public Function GetEstatusPagadoBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_EstatusPagado", AssemblyName)
        End Function
    End Class

    Public Class CLS_Configurar_Formulario_BAL
        Public Sub InstallDefaultValues()
        End Sub
        Public Function ValidarTipoBusquedaDefaultRecibidos() As Integer
            Return 0
        End Function
        Public Function GetConf_FormularioBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_ConfigurarFormulario", AssemblyName)
        End Function
    End Class

    Public Class CLS_ComprobanteBAL
    End Class

    Public Class CLS_SucursalBAL
        Public Function GetSucursalesBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_Sucursales", AssemblyName)
        End Function
    End Class

    Public Class CLS_SerieBAL
        Public Function GetSeriesBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_Series", AssemblyName)
        End Function
    End Class

    Public Class CLS_ProductoBAL
        Public Function GetProductsBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_Productos", AssemblyName)
        End Function
    End Class

    Public Class CLS_CatalogosBAL
        Public Function GetFormaPagoBookStructure() As CLS_BookStructure
            Return CLS_BookStructure.Plain("CFDIFormaPago", "Facturak")
        End Function
        Public Function GetMetodoPagoBookStructure() As CLS_BookStructure
            Return CLS_BookStructure.Plain("CFDIMetodoPago", "Facturak")
        End Function
    End Class

    Public Class CLS_PrintRuleBAL
        Public Function GetPrintRulesBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PrintRules", AssemblyName)
        End Function
    End Class

    Public Class CLS_ConfiguracionBAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_Configuracion", AssemblyName)
        End Function
    End Class

    Public Class CLS_GeneralConfigBAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_ConfiguracionGeneral", AssemblyName)
        End Function
    End Class

    Public Class CLS_RequestTemplateBAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PlantillasSolicitud", AssemblyName)
        End Function
    End Class

    Public Class CLS_UsuarioAgrupacion_BAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_UsuarioAgrupacion", AssemblyName)
        End Function
    End Class

    Public Class CLS_ListanegraBAL
        Public ReadOnly Property ConnectionString As String
            Get
                Return CONFIG.SystemConnectionString
            End Get
        End Property
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Complementos
    Public Class CLS_SubsetInfo
        Public Property Id As Integer
    End Class

    Public Class CLS_RecepcionPagosBAL
        Public Sub GetReportePAGRec()
        End Sub
        Public Sub RepSubPagosRecibidos()
        End Sub
        Public Sub RepSubFacPagosRecibidos()
        End Sub
        Public Function GetOrCreateSubsetPagosRecibidos() As CLS_SubsetInfo
            Return New CLS_SubsetInfo
        End Function
        Public Sub AddBotonesVisualesToSubsetPagosRecibidos(ByVal Id As Integer)
        End Sub
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PagosRecibidos", AssemblyName)
        End Function
        Public Function GetBookStructure2(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PagosRecibidos2", AssemblyName)
        End Function
        Public Function GetBookStructure3(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PagosRecibidos3", AssemblyName)
        End Function
        Public Function GetBookStructure4(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PagosRecibidos4", AssemblyName)
        End Function
        Public Function GetBookStructure5(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PagosRecibidos5", AssemblyName)
        End Function
        Public Function GetBookStructure6(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_PagosRecibidos6", AssemblyName)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Interfaces
    Public Class CLS_InterfaseBetaConfigBAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_InterfaseBeta", AssemblyName)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Clientes.ValroNor
    Public Class CLS_Bitacora_CFDI_BAL
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Return CLS_BookStructure.Plain("eFact_BitacoraCFDI", AssemblyName)
        End Function
    End Class
End Namespace
