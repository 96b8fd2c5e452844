' Installs and registers the satellite named by _AssemblyName in the host framework by overriding
' CLS_AssemblyStructure. ExecuteAssemblyBookStructure opens a set of check connections and
' publishes them on DataAccess.SqlHelper. It then runs a long fixed sequence of schema,
' default-data, menu, ribbon, permission and validation-procedure steps, committing only if every
' step returns and rolling back when an exception reaches it. GetDefaultBookStruct separately
' returns the book structures the satellite declares. The private helpers create menu and ribbon
' entries only when none exist, patch older menu rows in place, run bundled installers when a
' fixed executable is absent, and save a validation T-SQL body as a procedure record.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.PROCNASA
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Imports LORVAVEX.PROCNASA.Clases
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer
Imports DevExpress.XtraSplashScreen
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Facturak.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.Facturak

Namespace BusinessLayer.AssemblyStructures
''' <summary>
''' The Get* overrides report a fixed name, description, icon and address, while
''' ExecuteAssemblyBookStructure and GetDefaultBookStruct do the setup work. The class keeps no
''' instance fields, only constants, so each call builds fresh BAL objects.
''' </summary>
Public Class CLS_ChkValidaNet
    Inherits CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure
    ''' <summary>
    ''' Nombre Corto del Satelite
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _AssemblyName As String = "ValidaNet"
    ''' <summary>
    ''' Descripcion Corta del Satelite
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _AssemblyDescription As String = "Valida, Mide y Controla tus Facturas Recibidas."
    ''' <summary>
    ''' Executable name written into every EXE-type option that VerifyValidaNetMenu creates.
    ''' RepairMenu hard-codes the same file name in its SQL, so the two must change together.
    ''' </summary>
    Private Const mDefaultValidaNETExe = "ValidaNET.exe"
    ''' <summary>
    ''' These installer names and the one below are relative, so File.Exists and Process resolve
    ''' them against the current working directory when InstallOpenSSLLibrary runs.
    ''' </summary>
    Private Const CppInstaller = "vcredist_x86.exe"
    Private Const OpenSSLInstaller = "Win32OpenSSL_Light-0_9_8i.exe"
    ''' <summary>
    ''' Only whether a file exists at this absolute path decides if InstallOpenSSLLibrary runs the
    ''' two installers.
    ''' </summary>
    Private Const OpenSSLExecutablePath = "C:\OpenSSL\bin\openssl.exe"
    Private Const ValidaNetDefaultImageFile = "FondoValidaNet.jpg"

    ''' <summary>
    ''' Ejecuta la Creacion de la estructura de los libros
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer
        ' Declared outside the Try so the Catch can reach it. It stays Nothing if the constructor
        ' throws.
        Dim mCHKConnections As PROCNASA.Clases.CLS_CHKConnections
        Try
            mCHKConnections = New PROCNASA.Clases.CLS_CHKConnections
            'Estableciendo conexcion inicial para Verificadores de Tablas y Extensiones
            mCHKConnections.StartConnectionsAndTransactions()

            ' Reflection reads every public property of the connection object. If all of them are
            ' Nothing, the function leaves at once and returns the Integer default 0. Nothing is
            ' committed or rolled back and no step runs, but the Finally still closes the splash
            ' form.
            If mCHKConnections.GetType.GetProperties().All(Function(p) p.GetValue(mCHKConnections) Is Nothing) Then Exit Function
            ' Set on the shared SqlHelper property before any verification step runs. The Catch
            ' checks this shared property, not only the local variable, before it rolls back.
            DataAccess.SqlHelper.CHKConnections = mCHKConnections

            'Verificando campos requeridos en la base de datos
            RequiredColumns()

            'Nomeniclatura Estandar de los Satelites
            MyBase.ExecuteAssemblyBookStructure()

            'Verificando Consistencias
            VerifyDataBase()

            'Creando la Tabla de Certificados
            Dim mCertificateBAL As CLS_CertificadoBAL
            mCertificateBAL = New CLS_CertificadoBAL
            ' Each Alter* call in this block belongs to its own BAL or DAO. This method only fixes
            ' their order: after VerifyDataBase and before the default-data steps.
            mCertificateBAL.AlterTableCertificateTable()
            'Creando Campo para Anexar Recibos al reporte
            Dim mCFDFileBAL As New CLS_TipoComprobanteBAL
            mCFDFileBAL.AlterTableFieldReport()
            'Creando Campo para Anexar Templates de Impresión
            Dim mTemplateCFDFile As New CLS_PrintTemplateBAL
            mTemplateCFDFile.AlterTableFieldTemplate()
            'Creando Campo para Folio Numerico
            Dim oReceivedDao As New Facturak.DataLayer.CLS_ReceivedComprobanteDAO
            oReceivedDao.AlterTableFieldFolioNumber()
            'Verificando el Alta de Paises
            CoreFoundation.eBook.BusinessLayer.DefaultBooks.Country.VerifyCountryData()
            'Verificando Datos de Monedas
            CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_Currency.VerifyData()
            'Creando Tipos de CFD por defecto
            mCFDFileBAL.VerifyDefaultCFDTypes()
            '********************************************************
            '********* Creando Datos para Facturas Recibidas *********
            '********************************************************
            'Creando plantillas de Emisión de Notificaciones
            CLS_MailTemplateBAL.VerifyDefaultTemplatesCfg()
            'Creando los Clientes necesarios
            CLS_ClienteBAL.VerifyDefaultClients()
            'Creando el proveedor para validaNET
            Dim oSupplierBAL As New DefaultBooks.CLS_SupplierBAL
            Dim oIntegradorConfInfo As CLS_IntegradorConfigInfo
            oIntegradorConfInfo = oSupplierBAL.GetOrCreateDefaultIntegrador()
            'Creando Procedimientos para Folios en reportes pre-existentes
            Dim mBasicReportsBAL As New CLS_BasicReportsBAL()
            mBasicReportsBAL.VerifyGetCFDIProcedure()
            mBasicReportsBAL.VerifyGetCFDIRecibidoProcedure()
            'Llenando los cfdigenerales con la informacion Recibida
            Dim oCFDIGeneralesBAL As New CLS_ReceivedComprobanteBAL
            oCFDIGeneralesBAL.VerifyReceivedCFDRows(True)
            oCFDIGeneralesBAL.CreateRecividasDatosExtraView()
            oCFDIGeneralesBAL.Addcolumns() 'Agrega Columna de Usuario A ValidaNET
            oCFDIGeneralesBAL.VerifySerieRECPAG()
            '********************************************************
            '********* Creando Datos para ValidaNET *******************
            '********************************************************
            VerifyValidaNetMenu()
            ' Errors inside this step are shown in a message box and swallowed, so a ribbon
            ' problem neither aborts the setup nor triggers the rollback.
            VerifyValidaNetRibbon()
            'Validando Instalación de OpenSSL

            InstallOpenSSLLibrary()
            'Instalando Fondo para el Satelite
            Dim mClientConfBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_ClientConfiguration
            mClientConfBAL.InstallBackgroundImage(ValidaNetDefaultImageFile)

            'Reasignando Permisos a Programas
            Dim oPermissionBAL As New Facturak.BusinessLayer.CLS_PermissionBAL
            oPermissionBAL.VerifyValidaNETPermissions()
            'Llenando Informacion de Digitalizacion
            Dim oDigitalizadorBAL = New CLS_Digitalizador(_AssemblyName)
            ' The digitizer is built with _AssemblyName, so its own structure step runs for this
            ' satellite.
            oDigitalizadorBAL.ExecuteAssemblyBookStructure() 'Verificando puente con la venta digialzada
            'Actualización de ciclo de Firmas
            oCFDIGeneralesBAL.VerificaCicloDeFirmas()
            'Verificando Datos por Omisión 
            Dim oCuentaPagoBAL As New CoreFoundation.eBook.BusinessLayer.Facturak.CLS_CuentaPagoBAL
            oCuentaPagoBAL.GetDefaultData()
            'Verificando Datos por Omisión de Estatus de pagado
            Dim mEstatusPagado As New ClS_EstatusPagadoBAL
            mEstatusPagado.InstallDefaultValues()

            'Verificar Si Existe la Validacion Interna
            ValInterna()
            'Verificar FORMAT Numero a letras
            Dim oDigitalDocBAL As New CLS_DigitalDocumentsBAL
            oDigitalDocBAL.CreatefGetNumericValueString()
            'Verificando Datos por Omisión de ConfigurarFormulario
            Dim mConfigurarFormularioBAL As New CLS_Configurar_Formulario_BAL
            mConfigurarFormularioBAL.InstallDefaultValues()
            Dim oComprobanteBAL As New CLS_ComprobanteBAL
            mConfigurarFormularioBAL.ValidarTipoBusquedaDefaultRecibidos()

            'Cargando Recursos para el reporte de Pagos Recibidos
            Dim oPagosRecibidosBAL As New CLS_RecepcionPagosBAL
            oPagosRecibidosBAL.GetReportePAGRec()

            'Agregando Subreport del SetpagosRecibidos
            Dim oRecepcionPagosBAL As New CLS_RecepcionPagosBAL
            oRecepcionPagosBAL.RepSubPagosRecibidos()
            oRecepcionPagosBAL.RepSubFacPagosRecibidos()
            ' The two subreport calls run first. GetOrCreateSubsetPagosRecibidos then returns the
            ' subset record, and its Id is used to attach the visual buttons.
            Dim oSubsetInfo As CLS_SubsetInfo = oRecepcionPagosBAL.GetOrCreateSubsetPagosRecibidos
            oRecepcionPagosBAL.AddBotonesVisualesToSubsetPagosRecibidos(oSubsetInfo.Id)
            ' Verificando Buscar Relacionados para plantillas de Correo
            CLS_ReceivedComprobanteBAL.VerifyMailTemplate()


            ' The commit is reached only after every step above has returned. Any exception skips
            ' it and goes to the Catch.
            mCHKConnections.CloseWithCommit()
        Catch ex As Exception
            ' A rollback needs both the shared SqlHelper property and the local object to be set.
            ' A failure before either was assigned leaves nothing to roll back.
            If Not DataAccess.SqlHelper.CHKConnections Is Nothing AndAlso mCHKConnections IsNot Nothing Then
                mCHKConnections.CloseWithRollBack()
            End If
            Dim mMessage As String = String.Format("CLS_ChkValidaNet.ExecuteAssemblyBookStructure: {0}", ex.Message)
            Console.WriteLine(mMessage)
            ' Only the message text, prefixed with the class and method, goes into the new
            ' exception. The original exception is not attached as the inner one.
            Throw New Exception(mMessage)
        Finally
            ' Runs on success, on failure and on the early exit alike, closing any visible
            ' DevExpress splash form.
            If Not DevExpress.XtraSplashScreen.SplashScreenManager.Default Is Nothing Then
                If DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                    DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm()
                End If
            End If

        End Try

    End Function

    ''' <summary>
    ''' Obtiene la Descripcio Corta del Satelite
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAssemblyDescription() As String
        Return _AssemblyDescription
    End Function

    ''' <summary>
    ''' Obtiene el Nombre Corto del Satelite
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAssemblyName() As String
        Return _AssemblyName
    End Function

    ''' <summary>
    ''' Retorna Logo del Satelite
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAssemblyIcon() As System.Drawing.Image
        Return My.Resources.validanet_02
    End Function

    ''' <summary>
    ''' Obtiene la url del Satelite
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAssemblyUrl() As String
        Return "http://www.facturas-producto.example"
    End Function

    ''' <summary>
    ''' Obtiene las estructuras de los libros a Crear
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        ' The list keeps the order of the Add calls below. Each structure comes from a fresh BAL
        ' instance, and most of these calls receive _AssemblyName.
        Dim mCLSBookStructureList As List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        mCLSBookStructureList = New List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        Try
            'Lista de las Estructuras de los Libros
            '*** Libro --> Companias
            Dim mCompaniaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            mCLSBookStructureList.Add(mCompaniaBAL.GetCompanyInfoBookStructure(_AssemblyName))

            '*** Libro --> Tipo de Operacion
            Dim mTipoOperacionBAL As New CLS_TipoComprobanteBAL
            mCLSBookStructureList.Add(mTipoOperacionBAL.GetTipoOperacionBookStructure)
            '*** Libro --> Sucursales
            Dim mSucursalBAL As New CLS_SucursalBAL
            mCLSBookStructureList.Add(mSucursalBAL.GetSucursalesBookStructure(_AssemblyName))
            '*** Libro --> Certificados
            Dim mCertificateBAL As New CLS_CertificadoBAL
            mCLSBookStructureList.Add(mCertificateBAL.GetCertificateBookStructure(_AssemblyName))
            '*** Libro --> Series
            Dim mSeriesBAL As New CLS_SerieBAL
            mCLSBookStructureList.Add(mSeriesBAL.GetSeriesBookStructure(_AssemblyName))
            '*** Libro --> Plantillas de Email
            Dim mMailTemplateBAL As New CLS_MailTemplateBAL
            mCLSBookStructureList.Add(mMailTemplateBAL.GetEmailBookStructure(_AssemblyName))
            '*** Libro --> Productos
            Dim mProductBAL As New CLS_ProductoBAL
            mCLSBookStructureList.Add(mProductBAL.GetProductsBookStructure(_AssemblyName))
            '*** Libro --> Forma de Pago
            Dim mFormaPagoBAL As New CLS_CatalogosBAL
            ' This one CLS_CatalogosBAL instance supplies both the payment-form structure and the
            ' payment-method structure.
            mCLSBookStructureList.Add(mFormaPagoBAL.GetFormaPagoBookStructure())
            '*** Libro --> Metodo de Pago
            mCLSBookStructureList.Add(mFormaPagoBAL.GetMetodoPagoBookStructure())
            '*** Libro --> PrintTemplate
            Dim mPrintTemplateBAL As New CLS_PrintTemplateBAL
            mCLSBookStructureList.Add(mPrintTemplateBAL.GetPrintTemplatesBookStructure(_AssemblyName))
            '*** Libro --> PrintRules
            Dim mPrintRuleBAL As New CLS_PrintRuleBAL
            mCLSBookStructureList.Add(mPrintRuleBAL.GetPrintRulesBookStructure(_AssemblyName))
            '*** Libro --> Configuración
            Dim mConfigBAL As New CLS_ConfiguracionBAL
            mCLSBookStructureList.Add(mConfigBAL.GetBookStructure(_AssemblyName))

            '*** Libro --> Configuración General
            Dim mGeneralConfigBAL As New CLS_GeneralConfigBAL
            mCLSBookStructureList.Add(mGeneralConfigBAL.GetBookStructure(_AssemblyName))

            '*** Libro --> Pais
            Dim mPaisBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Country
            mCLSBookStructureList.Add(mPaisBAL.GetBookStructure(_AssemblyName))
            '*** Libro --> Estado
            Dim mEstadoBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.State
            mCLSBookStructureList.Add(mEstadoBAL.GetBookStructure(_AssemblyName))
            '*** Libro --> Moneda
            Dim mMonedaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_Currency
            mCLSBookStructureList.Add(mMonedaBAL.GetBookStructure(_AssemblyName))
            ''*** Libro --> Clientes
            Dim mClienteBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.Client
            mCLSBookStructureList.Add(mClienteBAL.GetClientsBookStructure(_AssemblyName))
            ''*** Libro --> Productos
            Dim mProductosBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_ProductBAL
            mCLSBookStructureList.Add(mProductosBAL.GetBookStructure(_AssemblyName))

            '*** Libro --> Proveedores
            Dim oSupplierBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            mCLSBookStructureList.Add(oSupplierBAL.GetBookStructure(_AssemblyName))
            '***** Libro --> Usuarios Por Socio
            Dim mSocioUsuarioBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_SupplierBAL
            ' A second CLS_SupplierBAL instance supplies the per-partner user structure, in
            ' addition to the supplier structure above.
            mCLSBookStructureList.Add(mSocioUsuarioBAL.GetBookStructureSupplierUsers(_AssemblyName))
            '*** Libro -->  Interface Beta 
            Dim mInterfaseBetaConfigBAL As New Facturak.BusinessLayer.Interfaces.CLS_InterfaseBetaConfigBAL
            mCLSBookStructureList.Add(mInterfaseBetaConfigBAL.GetBookStructure(_AssemblyName))
            ''** Libro --> Plantillas de solicitud
            Dim mRequestTemplateBAL As New CLS_RequestTemplateBAL
            mCLSBookStructureList.Add(mRequestTemplateBAL.GetBookStructure(_AssemblyName))
            '*** Libro --> Cuentas de Banco
            Dim mCuentabanco As New CoreFoundation.eBook.BusinessLayer.Facturak.CLS_CuentaPagoBAL
            mCLSBookStructureList.Add(mCuentabanco.GetBookStructure(_AssemblyName))
            '*** Libro --> Bitacora de Errores de CFD
            Dim mBitacoraCFDIBAL As New Facturak.BusinessLayer.Clientes.ValroNor.CLS_Bitacora_CFDI_BAL
            mCLSBookStructureList.Add(mBitacoraCFDIBAL.GetBookStructure(_AssemblyName))
            '*** Libro --> Bitacora de Estatus Pagado
            Dim mEstatusPagado As New ClS_EstatusPagadoBAL
            mCLSBookStructureList.Add(mEstatusPagado.GetEstatusPagadoBookStructure(_AssemblyName))
            '*** Libro --> Historial de Estatus Pagado
            Dim mHistorialEstatusPagado As New CLS_HistorialEstatusPagadoBAL
            mCLSBookStructureList.Add(mHistorialEstatusPagado.GetBookStructure(_AssemblyName))
            '*** Libro --> Configurar Formulario
            Dim mConfigurarFormularioBAL As New CLS_Configurar_Formulario_BAL
            mCLSBookStructureList.Add(mConfigurarFormularioBAL.GetConf_FormularioBookStructure(_AssemblyName))
            '*** Libro --> Pagos Recibidos
            Dim mPagosRecibidosBAL As New CLS_RecepcionPagosBAL
            ' CLS_RecepcionPagosBAL contributes six structures, GetBookStructure through
            ' GetBookStructure6, added in that order.
            mCLSBookStructureList.Add(mPagosRecibidosBAL.GetBookStructure(_AssemblyName))
            mCLSBookStructureList.Add(mPagosRecibidosBAL.GetBookStructure2(_AssemblyName))
            mCLSBookStructureList.Add(mPagosRecibidosBAL.GetBookStructure3(_AssemblyName))
            mCLSBookStructureList.Add(mPagosRecibidosBAL.GetBookStructure4(_AssemblyName))
            mCLSBookStructureList.Add(mPagosRecibidosBAL.GetBookStructure5(_AssemblyName))
            mCLSBookStructureList.Add(mPagosRecibidosBAL.GetBookStructure6(_AssemblyName))
            '*** Libro --> Asociar Usuarios y Sucursales
            Dim mUsuarioSucursalesBAL As New CLS_UsuarioAgrupacion_BAL
            mCLSBookStructureList.Add(mUsuarioSucursalesBAL.GetBookStructure(_AssemblyName))
            Return mCLSBookStructureList
        Catch ex As Exception
            ' Any failure while building the list is wrapped with this prefix and rethrown, so
            ' callers never receive a partial list.
            Dim mMessage As String = String.Format("eFacturak.GetDefaultBookStruct: {0}", ex.Message)
            Console.WriteLine(mMessage)
            Throw New Exception(mMessage)
        End Try
    End Function

    ''' <summary>
    ''' Creates a ribbon tab, one group under it, and four category items under the group, but only
    ''' when the ribbon configuration table has no row whose Description or ProgramCode is
    ''' 'ValidaNet'. Each category item points at an existing menu option found by its caption. Any
    ''' exception, including a caption that matches no option, is shown in an information message
    ''' box and not rethrown.
    ''' </summary>
    Private Sub VerifyValidaNetRibbon()
        Dim mRibbonConfBAL As New CLS_RibbonConfiguration
        Dim mRibbonConfInfo As CLS_RibbonConfigurationInfo
        Dim mValNetTable As DataTable = mRibbonConfBAL.GetSimpleTable
        Dim mValNetRows As Array
        Dim mNewValNetId As Integer
        Try
            ' Every row inserted below gets ProgramCode set to _AssemblyName, so on the next run
            ' this filter finds them and the whole block is skipped.
            mValNetRows = mValNetTable.Select("Description = 'ValidaNet' or ProgramCode = 'ValidaNet'")
            '************ ValidaNet ***************
            If mValNetRows.Length <= 0 Then
                '************ ValidaNet ***************
                mRibbonConfInfo = New CLS_RibbonConfigurationInfo()
                With mRibbonConfInfo
                    .Descripcion = "validaNet"
                    .ParentId = 0
                    .Order = 0
                    .ItemType = EntityTypeMenu.Ribbon
                    .ProgramCode = _AssemblyName
                End With
                ' InsertParent returns the new row's Id, which becomes the ParentId of the group.
                mNewValNetId = mRibbonConfBAL.InsertParent(mRibbonConfInfo)
                '************ Operación Diaria***************
                mRibbonConfInfo = New CLS_RibbonConfigurationInfo()
                With mRibbonConfInfo
                    .Descripcion = "Operación Diaria"
                    .ParentId = mNewValNetId
                    .Order = 0
                    .ItemType = EntityTypeMenu.Grupo
                    .ProgramCode = _AssemblyName
                End With
                ' mNewValNetId is overwritten with the group's Id, so every child inserted in the
                ' loop goes under the group, not under the ribbon root.
                mNewValNetId = mRibbonConfBAL.InsertParent(mRibbonConfInfo)
                Dim mOptionsToMove As New List(Of String)
                ' These captions must match Opcion values exactly, including the trailing period
                ' of 'Proveedores.', which is how VerifyValidaNetMenu names that option.
                mOptionsToMove.Add("Proveedores.")
                mOptionsToMove.Add("Importación de Facturas")
                mOptionsToMove.Add("Facturas Recibidas")
                mOptionsToMove.Add("Descarga de certificados")
                Dim mOptionsDataTable As DataTable = mRibbonConfBAL.GetOptionMenu
                For Each mOptionDescription As String In mOptionsToMove
                    mRibbonConfInfo = New CLS_RibbonConfigurationInfo
                    ' Select returns the matching rows as an array, and GetValue(0) takes the
                    ' first. If no row matches, GetValue(0) throws: the loop ends in the
                    ' message-box Catch, and the rows inserted before it stay in place.
                    Dim mRowInfo As DataRow = mOptionsDataTable.Select(String.Format("Opcion = '{0}'", mOptionDescription)).GetValue(0)
                    Dim mDescription As String
                    ' Column 0 is read as the option Id and column 1 as the caption, by position
                    ' rather than by name, so the column order of GetOptionMenu must not change.
                    Dim mMenuOptionId As Integer = mRowInfo(0)
                    mDescription = mRowInfo(1)
                    With mRibbonConfInfo
                        .Descripcion = mDescription
                        .ItemType = EntityTypeMenu.CategoryItem
                        .MenuOptionId = mMenuOptionId
                        .Order = 0
                        .ParentId = mNewValNetId
                        .ProgramCode = _AssemblyName
                    End With
                    mRibbonConfBAL.InsertChild(mRibbonConfInfo)
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Crea las columnas que son requeridas para validanet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RequiredColumns()
        ' Adds BackupFrecuency to dbCONFIG99 as INT NOT NULL with default 1, only when sys.columns
        ' shows it is missing, so a second run changes nothing. Any failure is rethrown with a
        ' method prefix and aborts ExecuteAssemblyBookStructure.
        Try
            Dim mSqlSentence As String
            mSqlSentence = "IF NOT EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'BackupFrecuency'" & _
                            " AND Object_ID = Object_ID(N'dbCONFIG99')) BEGIN ALTER TABLE[dbCONFIG99]" & _
                            " ADD[BackupFrecuency] INT NOT NULL DEFAULT(1) END"
            DataAccess.SqlHelper.ExecuteNonQuery(mSqlSentence, PROCNASA.[GLOBAL].CONFIG.EstuderConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("RequiredColumns: {0}", ex.Message))
        End Try

    End Sub

    ''' <summary>
    '''Cargando las Opciones del menu de ValidaNet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VerifyValidaNetMenu()
        ' FindBy looks for a top-level entry (ParentId 0) with this ProgramCode. If it finds none,
        ' or returns Nothing, the whole tree is built. Otherwise the method goes straight to
        ' RepairMenu.
        Try
            Dim mMenuInfo As New CoreFoundation.Estuder.EntityObjects.CLS_MenuInfo
            mMenuInfo.ProgramCode = _AssemblyName
            mMenuInfo.ParentId = 0
            Dim mMenuBAL As New CoreFoundation.Estuder.BusinessLayer.CLS_MENU
            Dim mMenuInfoList As Generic.List(Of CoreFoundation.Estuder.EntityObjects.CLS_MenuInfo) = mMenuBAL.FindBy(mMenuInfo)
            If mMenuInfoList Is Nothing OrElse mMenuInfoList.Count = 0 Then

                ' Menu principal
                '===================================================================================
                Dim mValidaNetMenuId As Integer = mMenuBAL.CreateMenuItem(0, _AssemblyName, "", _AssemblyName)
                Dim moBookBAL As New CoreFoundation.eBook.BusinessLayer.CLS_Book
                Dim moReportBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                Dim mConfiguracionMasterId As Integer
                Dim mBasicaMasterId As Integer
                Dim mInicializarMasterId As Integer
                Dim mAvanzadaMasterId As Integer

                'Configuracion
                '=========================================================================================
                mConfiguracionMasterId = mMenuBAL.CreateMenuItem(mValidaNetMenuId, "Configuración", "", _AssemblyName)

                'Inicializar
                '==================================================
                mInicializarMasterId = mMenuBAL.CreateMenuItem(mConfiguracionMasterId, "Inicializa el sistema", "", _AssemblyName)
                ' Each EXE option starts mDefaultValidaNETExe with the user and password
                ' placeholders followed by a screen code, plus an icon converted to PNG bytes. The
                ' same code can sit under two parents, as AA does here and under Basica.
                mMenuBAL.CreateMenuOption(mInicializarMasterId, "Asistente de Configuracion General", "", "EXE", mDefaultValidaNETExe, "&USR &PASS ACI", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Configuration_Wizard, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mInicializarMasterId, "Datos de la Empresa", "", "EXE", mDefaultValidaNETExe, "&USR &PASS AA", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Company, Imaging.ImageFormat.Png), "", _AssemblyName)
                ''Informacion Basica
                ''===================================================
                mBasicaMasterId = mMenuBAL.CreateMenuItem(mConfiguracionMasterId, "Basica", "", _AssemblyName)
                ' AAK1 is the code written now. RepairMenu rewrites rows that still hold AAK to
                ' this value.
                mMenuBAL.CreateMenuOption(mBasicaMasterId, "Configuracion General", "", "EXE", mDefaultValidaNETExe, "&USR &PASS AAK1", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Configuration_Wizard, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mBasicaMasterId, "Datos de la Empresa", "", "EXE", mDefaultValidaNETExe, "&USR &PASS AA", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Company, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mBasicaMasterId, "Plantillas de Email", "", "EXE", mDefaultValidaNETExe, "&USR &PASS AF", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.email_templates, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mBasicaMasterId, "Formatos de Impresión", "", "EXE", mDefaultValidaNETExe, "&USR &PASS AG", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Print_Formats, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mBasicaMasterId, "Conf. Ventana Facturas Recibidas", "", "EXE", mDefaultValidaNETExe, "&USR &PASS CFR", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Window_Configuration, Imaging.ImageFormat.Png), "", _AssemblyName)
                ''Informacion Avanzada
                ''===================================================
                mAvanzadaMasterId = mMenuBAL.CreateMenuItem(mConfiguracionMasterId, "Avanzada", "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mAvanzadaMasterId, "Reglas de impresión", "", "EXE", mDefaultValidaNETExe, "&USR &PASS AAJ", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Print_Formats, Imaging.ImageFormat.Png), "", _AssemblyName)


                ''Operacion
                ''==========================================================================
                Dim mOperacionMasterId As Integer = mMenuBAL.CreateMenuItem(mValidaNetMenuId, "Operacion", "", _AssemblyName)

                ' The integrator option refers to an integrator record by Id instead of an
                ' executable. ExecuteAssemblyBookStructure calls GetOrCreateDefaultIntegrador
                ' before this menu step runs.
                Dim mIntegradorEconta As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_IntegradorConfigBAL
                Dim mIntegradorProveedoresId As Integer = mIntegradorEconta.GetId("eIntegradorProveedores")
                Dim mProvOperacionDiariaId As Integer = mMenuBAL.CreateMenuItem(mOperacionMasterId, "Diaria", "", _AssemblyName)
                ' VerifyValidaNetRibbon searches for the captions of this option and the next
                ' three, so renaming any of them breaks the ribbon step.
                mMenuBAL.CreateMenuOption(mProvOperacionDiariaId, "Proveedores.", "", "INTEGRADOR", mIntegradorProveedoresId, LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Suppliers, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mProvOperacionDiariaId, "Importación de Facturas", "", "EXE", mDefaultValidaNETExe, "&USR &PASS CDA 1", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.document_import, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mProvOperacionDiariaId, "Facturas Recibidas", "", "EXE", mDefaultValidaNETExe, "&USR &PASS CEA", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.folder_documents, Imaging.ImageFormat.Png), "", _AssemblyName)
                mMenuBAL.CreateMenuOption(mProvOperacionDiariaId, "Descarga de certificados", "", "EXE", mDefaultValidaNETExe, "&USR &PASS DH", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Download_certificates, Imaging.ImageFormat.Png), "", _AssemblyName)

                ''Reportes
                ''========================================================
                Dim mReportesMasterId As Integer = mMenuBAL.CreateMenuItem(mValidaNetMenuId, "Reportes", "", _AssemblyName)
                ' A report option stores the Id found by report name instead of an executable and
                ' an argument string.
                mMenuBAL.CreateMenuOption(mReportesMasterId, "Importaciones Realizadas", "", "REPORTE", moReportBAL.GetId("ReporteDeImportacion"), LORVAVEX.PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.document_import, Imaging.ImageFormat.Png), "", _AssemblyName)
                ''Procesos
                ''=======================================================
                Dim mProvProcesoMasterId As Integer = mMenuBAL.CreateMenuItem(mValidaNetMenuId, "Procesos", "", _AssemblyName)
                ' DCV is the code written now. RepairMenu upgrades rows that still hold DC.
                mMenuBAL.CreateMenuOption(mProvProcesoMasterId, "Verificación de tablas", "", "EXE", mDefaultValidaNETExe, "&USR &PASS DCV", PROCNASA.BusinessLayer.CLS_Image.ConvertImageToByteArray(My.Resources.Verification, Imaging.ImageFormat.Png), "", _AssemblyName)

            End If
            ' Sits outside the If, so the repairs also apply to menus created on earlier runs.
            RepairMenu()
        Catch ex As Exception
            Dim mMessage As String = String.Format("CLS_ChkValidaNet.VerifyFacturakMenu: {0}", ex.Message)
            Console.WriteLine(mMessage)
            Throw New Exception(mMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Realist las reparaciones de las opciones del menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RepairMenu()
        ' Four UPDATE statements, one per line, are sent as one batch. Each WHERE clause excludes
        ' rows already in the target state, so running the batch again changes nothing more. The
        ' first three touch only rows with TIPO01 = 1. The last one matches any row with the CEA
        ' argument that still points at the other executable.
        Try
            Dim mStrBuilder As StringBuilder = New StringBuilder

            'Repare el ejecutable de las entradas
            mStrBuilder.AppendLine("update dbDBFILE01 set ARCHIVO01='ValidaNET.exe' where ProgramCode ='ValidaNet' AND TIPO01=1 AND ARCHIVO01<>'ValidaNET.exe'")
            'Repare la entrada AAK
            mStrBuilder.AppendLine("update dbDBFILE01 set PARAM01='&USR &PASS AAK1' where ProgramCode ='ValidaNet' AND TIPO01=1 AND PARAM01='&USR &PASS AAK'")
            'Repare la Entrada DC
            mStrBuilder.AppendLine("update dbDBFILE01 set PARAM01='&USR &PASS DCV' where ProgramCode ='ValidaNet' AND TIPO01=1 AND PARAM01='&USR &PASS DC'")
            'REPARAR OPCIONES INCORRECTAS DE VALIDANET
            mStrBuilder.AppendLine("UPDATE [dbDBFILE01] SET ARCHIVO01 = 'ValidaNET.exe', ProgramCode = 'ValidaNET' WHERE PARAM01 = '&USR &PASS CEA' AND ARCHIVO01 = 'eFacturas.exe'")
            'Ejecutando consulta de reparacion
            DataAccess.SqlHelper.ExecuteNonQuery(mStrBuilder.ToString, PROCNASA.[GLOBAL].CONFIG.EstuderConnectionString)
        Catch ex As Exception
            ' A failed repair is rethrown with this prefix. It then passes through
            ' VerifyValidaNetMenu and aborts the setup.
            Throw New Exception(String.Format("RepairMenu: {0}", ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when the OpenSSL executable already exists at the fixed path. Otherwise it runs
    ''' the runtime installer first and the OpenSSL installer second, each silently and to
    ''' completion. It is Shared because it uses only constants.
    ''' </summary>
    Private Shared Sub InstallOpenSSLLibrary()
        Try
            If File.Exists(OpenSSLExecutablePath) Then Return
            'Instalando Paquetes
            Install(CppInstaller, "/verysilent")
            Install(OpenSSLInstaller, "/verysilent")

        Catch ex As Exception
            Dim mMessage As String = String.Format("CLS_eFacturacion.InstallOpenSSLLibrary: {0}", ex.Message)
            Console.WriteLine(mMessage)
            Throw New Exception(mMessage)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the installer with the given arguments and blocks until it exits, so the two
    ''' installers never run at the same time. A missing file raises an error, which is wrapped and
    ''' rethrown like any start failure. The installer's exit code is not read.
    ''' </summary>
    Private Shared Sub Install(InstallerFullPath As String, Parameters As String)
        Try
            Dim StartInfo As ProcessStartInfo
            If File.Exists(InstallerFullPath) Then
                Using oProcess As Process = New Process()
                    StartInfo = New ProcessStartInfo(InstallerFullPath, Parameters)
                    oProcess.StartInfo = StartInfo
                    oProcess.Start()
                    oProcess.WaitForExit()
                End Using
            Else
                Throw New Exception(String.Format("No fue posible encontrar el instalador del open SSL {0}", InstallerFullPath))
            End If
        Catch ex As Exception
            Dim mMessage As String = String.Format("CLS_eFacturacion.InstallerFullPath: {0}", ex.Message)
            Console.WriteLine(mMessage)
            Throw New Exception(mMessage)
        End Try
    End Sub
    ''' <summary>
    ''' Obtine los Datos de la Validacion Interna
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ValInterna()

        ' Registers a procedure record named MetodoDePago under code ValInterna, whose T-SQL
        ' checks one received document. The body clears the document's MENSAJE, then appends a
        ' text for each failed check and sets @VAL to 1. It is saved with an input @NUMDOC and an
        ' output @VAL, and UpdateBaseStoredProcedure is then called on the reloaded record.
        Dim procedureBAL As CLS_ProceduresDbBAL
        Dim parameterBAL As CLS_ProgramParametersBAL
        Dim procedure As CLS_ProceduresDbInfo
        Dim parameterList As List(Of CLS_ProgramParametersInfo)
        Dim listanegraBAL As Facturak.BusinessLayer.CLS_ListanegraBAL
        Dim listedProcedures As List(Of CLS_ProceduresDbInfo)

        Dim stored As String

        Try

            procedureBAL = New CLS_ProceduresDbBAL
            parameterBAL = New CLS_ProgramParametersBAL
            procedure = New CLS_ProceduresDbInfo()
            parameterList = New List(Of CLS_ProgramParametersInfo)
            listanegraBAL = New Facturak.BusinessLayer.CLS_ListanegraBAL
            listedProcedures = New List(Of CLS_ProceduresDbInfo)

            ' Loads every procedure saved under the ValInterna code. Whether one named
            ' MetodoDePago is among them decides if anything is created.
            listedProcedures = procedureBAL.GetEntityLists("ValInterna")

            ' Once that record exists, this body is never rebuilt, so edits to the T-SQL below
            ' only reach databases where the record is missing.
            If listedProcedures.Where(Function(x) x.Name = "MetodoDePago").Count = 0 Then

                Dim mCommand As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                ' Table names are looked up through CLS_MAESTRA with CLS_ListanegraBAL's
                ' connection string and pasted into the SQL text, so the saved body holds the
                ' names that applied when it was created.
                mCommand.ConnectionString = listanegraBAL.ConnectionString
                Dim cfdiMetodoPago As String = mCommand.GetHeaderTableName("CFDIMetodoPago")
                Dim eFact_ReceivedCFD As String = mCommand.GetHeaderTableName("eFact_ReceivedCFD")

                'Numero de Metodo Pago
                stored = ""
                ' MENSAJE is cleared first so each check can append its own text. @VAL starts at
                ' 0, and any failing check sets it to 1.
                stored += "UPDATE " + eFact_ReceivedCFD + " SET MENSAJE = '' WHERE NUM_DOC = @NUMDOC "
                stored += "SET @VAL = 0 "
                stored += "DECLARE @METODO AS INT "
                ' Version 3.3 documents are searched for FORMAPAGO= and others for METODODEPAGO=".
                ' The offsets 10 and 13 place the cut right after the opening quote. For example,
                ' a match at position p for FORMAPAGO= keeps text from p+11 on. SUBSTRING from
                ' position 0 then drops the closing quote. Spaces, '/', '-', '.' and &QUOT; are
                ' stripped before the value is compared with EMETODODEPAGO.CLAVE. A document with
                ' no such attribute is flagged.
                stored += "SELECT @METODO = (CASE WHEN PATINDEX((CASE WHEN VERSION=3.3 THEN '%FORMAPAGO=%' ELSE '%METODODEPAGO=""%' END),A.CFDXML)<=0 THEN 1 WHEN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(SUBSTRING(RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX((CASE WHEN VERSION=3.3 THEN '%FORMAPAGO=%' ELSE '%METODODEPAGO=""%' END),A.CFDXML) - (CASE WHEN VERSION=3.3 THEN 10 ELSE 13 END)),0,PATINDEX('%"" %',RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX((CASE WHEN VERSION=3.3 THEN '%FORMAPAGO=%' ELSE '%METODODEPAGO=""%' END),A.CFDXML) - (CASE WHEN VERSION=3.3 THEN 10 ELSE 13 END)))), ' ',''),'/',''), '-',''), '.',''), '&QUOT;','') NOT IN (SELECT P.CLAVE FROM EMETODODEPAGO P) THEN 1 ELSE 0 END) FROM " + eFact_ReceivedCFD + " A WHERE NUM_DOC = @NUMDOC "
                ' @METODO is 1 when the attribute is absent or its cleaned value is not a CLAVE in
                ' EMETODODEPAGO. In either case the message is appended and @VAL becomes 1.
                stored += "IF @METODO = 1 BEGIN UPDATE " + eFact_ReceivedCFD + " SET MENSAJE = MENSAJE + 'EL METODO DE PAGO NO SE ENCUENTRA EN LA LISTA DE METODOS PERMITIDOS.' WHERE NUM_DOC = @NUMDOC SET @VAL = 1 End "

                'Suma de Conceptos = subtotal
                stored += "DECLARE @XML AS XML, "
                stored += "@HDOC AS INT, "
                stored += "@SUM AS FLOAT, "
                stored += "@SUB AS FLOAT, "
                stored += "@IMPTRAS AS FLOAT, "
                stored += "@IMPRET AS FLOAT, "
                stored += "@DESC AS FLOAT, "
                stored += "@TOT AS FLOAT "
                ' Normalizes the text before parsing. Accented capitals and Ñ are replaced, and
                ' the acute accent, commas, CR and LF are removed, so an amount such as 1,234.50
                ' becomes 1234.50 before FLOAT conversion. A prefix is cut at fixed offsets: when
                ' the text from character 38 starts with STAN, parsing starts at character 56.
                ' When the text starts with <?XML, it starts at character 39. Otherwise the whole
                ' text is used.
                stored += "SELECT @XML = (CASE WHEN SUBSTRING(CFDXML,38, LEN(CFDXML) - 37) LIKE 'STAN%' " & _
                          "THEN SUBSTRING(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(CFDXML, 'Á', 'A'), 'É','E'), 'Í', 'I'), 'Ó', 'O'), 'Ú','U'), 'Á', 'A'), 'É','E'), 'Í', 'I'), 'Ó', 'O'), 'Ú','U'), 'Ñ', 'N'), 'Ñ','N'), '´', ''), ',', ''), CHAR(13), ''), CHAR(10), ''), 56, LEN(CFDXML) - 55) " & _
                          "WHEN CFDXML LIKE '<?XML%' THEN SUBSTRING(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(CFDXML, 'Á', 'A'), 'É','E'), 'Í', 'I'), 'Ó', 'O'), 'Ú','U'), 'Á', 'A'), 'É','E'), 'Í', 'I'), 'Ó', 'O'), 'Ú','U'), 'Ñ', 'N'), 'Ñ','N'), '´', ''), ',', ''), CHAR(13), ''), CHAR(10), ''), 39, LEN(CFDXML) - 38) " & _
                          "ELSE REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(CFDXML, 'Á', 'A'), 'É','E'), 'Í', 'I'), 'Ó', 'O'), 'Ú','U'), 'Á', 'A'), 'É','E'), 'Í', 'I'), 'Ó', 'O'), 'Ú','U'), 'Ñ', 'N'), 'Ñ','N'), '´', ''), ',', ''), CHAR(13), ''), CHAR(10), '') END)  FROM " + eFact_ReceivedCFD + " WHERE NUM_DOC = @NUMDOC "
                ' Every OPENXML query below uses this handle, and SP_XML_REMOVEDOCUMENT releases
                ' it at the end of the body.
                stored += "EXEC SP_XML_PREPAREDOCUMENT @HDOC OUTPUT, @XML "
                ' OPENXML without a WITH clause returns the edge table, where an attribute's value
                ' is a text child of the attribute node. @SUM therefore adds every text under an
                ' IMPORTE node whose parent is a CONCEPTO node. When no such node exists, SUM
                ' yields NULL.
                stored += "SELECT @SUM = SUM(CONVERT(FLOAT, ISNULL(CONVERT(NVARCHAR(100), ISNULL(TEXT,'')), 0))) FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT A.ID FROM (SELECT ID, LOCALNAME FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT ID FROM OPENXML(@HDOC, '/*') WHERE LOCALNAME = 'CONCEPTO'))A WHERE A.LOCALNAME = 'IMPORTE') "
                ' Each header amount is read the same way, from the text under the named node. If
                ' several nodes share that name, the variable keeps the value of the last row
                ' returned.
                stored += "SELECT @SUB = CONVERT(FLOAT, ISNULL(CONVERT(NVARCHAR(100), ISNULL(TEXT,'')), 0)) FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT ID FROM OPENXML(@HDOC, '/*') WHERE LOCALNAME = 'SUBTOTAL') "
                stored += "SELECT @IMPTRAS = CONVERT(FLOAT, ISNULL(CONVERT(NVARCHAR(100), ISNULL(TEXT,'')), 0)) FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT ID FROM OPENXML(@HDOC, '/*') WHERE LOCALNAME = 'TOTALIMPUESTOSTRASLADADOS') "
                stored += "SELECT @IMPRET = CONVERT(FLOAT, ISNULL(CONVERT(NVARCHAR(100), ISNULL(TEXT,'')), 0)) FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT ID FROM OPENXML(@HDOC, '/*') WHERE LOCALNAME = 'TOTALIMPUESTOSRETENIDOS') "
                ' Only a DESCUENTO node whose parent id is 0, the root element in the edge table,
                ' is counted. Discounts on single concepts are therefore left out.
                stored += "SELECT @DESC = CONVERT(FLOAT, ISNULL(CONVERT(NVARCHAR(100), ISNULL(TEXT,'')), 0)) FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT ID FROM OPENXML(@HDOC, '/*') WHERE LOCALNAME = 'DESCUENTO' AND PARENTID = 0) "
                stored += "SELECT @TOT = CONVERT(FLOAT, ISNULL(CONVERT(NVARCHAR(100), ISNULL(TEXT,'')), 0)) FROM OPENXML(@HDOC, '/*') WHERE PARENTID IN (SELECT ID FROM OPENXML(@HDOC, '/*') WHERE LOCALNAME = 'TOTAL') "

                ' The check passes when the rounded concept sum equals the rounded subtotal or
                ' differs from it by exactly 0.01. For a subtotal of 100.00, sums of 99.99, 100.00
                ' and 100.01 pass, and 100.02 fails. If @SUM or @SUB is NULL, every comparison is
                ' unknown, so the ELSE branch flags the document.
                stored += "IF (ROUND(@SUM,2) = ROUND(@SUB,2)) OR (ROUND(@SUM,2) = (ROUND(@SUB,2) + 0.01)) OR (ROUND(@SUM,2) = (ROUND(@SUB,2) - 0.01)) BEGIN SET @VAL = @VAL END ELSE BEGIN UPDATE " + eFact_ReceivedCFD + " SET MENSAJE = MENSAJE + ' LA SUMA DE CONCEPTOS ES DIFERENTE AL SUBTOTAL.' WHERE NUM_DOC = @NUMDOC SET @VAL = 1 END "
                ' The expected total is subtotal plus transferred taxes, minus withheld taxes,
                ' minus discount, each rounded to two places, with a missing tax, discount or
                ' total read as 0. For example, 100 + 16 - 0 - 10 = 106 matches a total of 106. A
                ' NULL @SUB makes the left side NULL, so this check does not fire, but the
                ' subtotal check above has already flagged the document.
                stored += "IF ROUND((ROUND(@SUB,2) + ROUND(ISNULL(@IMPTRAS,0),2) - ROUND(ISNULL(@IMPRET,0),2) - ROUND(ISNULL(@DESC,0),2)),2) != (ROUND(ISNULL(@TOT,0),2)) BEGIN UPDATE " + eFact_ReceivedCFD + " SET MENSAJE = MENSAJE + ' LA SUMA DE SUBTOTAL, IMPUESTOS Y DESCUENTO ES DIFERENTE AL TOTAL.' WHERE NUM_DOC = @NUMDOC SET @VAL = 1 END "
                stored += "EXEC SP_XML_REMOVEDOCUMENT @HDOC "

                'Numoro de Metodo Pago
                procedure = New CLS_ProceduresDbInfo
                procedure.Code = "ValInterna"
                procedure.Description = "Validacion interna para validanet"
                procedure.Name = "MetodoDePago"
                procedure.StoredProcedure = stored
                ' Save returns the new record's Id, which links both parameters to this procedure.
                Dim procedure_ID As Integer = procedureBAL.Save(procedure)

                Dim parameter_ID As Integer = 0

                ' @NUMDOC is the input that selects the document. @VAL, saved next, is the output:
                ' 0 when every check passes, 1 when any check fails.
                parameter_ID = parameterBAL.Save(New CLS_ProgramParametersInfo With {.ProcedureId = procedure_ID, .Name = "@NUMDOC", .Description = "ID", .FieldType = "NUMERO", .Comparator = "=", .DefaultValue = "", .Type = "ENTRADA", .EnvironmentVariable = 0, .Mandatory = False, .Read_Only = False})
                parameter_ID = parameterBAL.Save(New CLS_ProgramParametersInfo With {.ProcedureId = procedure_ID, .Name = "@VAL", .Description = "Valor", .FieldType = "TEXTO", .Comparator = "=", .DefaultValue = "", .Type = "SALIDA", .EnvironmentVariable = 0, .Mandatory = False, .Read_Only = False})

                ' The procedure is reloaded by Id before UpdateBaseStoredProcedure, so that call
                ' gets the record as stored rather than the local object.
                procedure = procedureBAL.GetEntityObjects(procedure_ID)
                parameterList = parameterBAL.GetEntityObjectsList(parameter_ID)
                procedureBAL.UpdateBaseStoredProcedure(procedure)

            End If

        Catch ex As Exception
            ' The error is wrapped with a method prefix and rethrown to
            ' ExecuteAssemblyBookStructure, whose Catch then rolls back the check connections.
            Throw New Exception(String.Format("ValInterna: {0}", ex.Message))
        End Try

    End Sub

End Class
End Namespace
