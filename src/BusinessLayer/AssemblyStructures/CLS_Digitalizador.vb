' Describes the digitizer module to the eBook framework: it supplies the module's name,
' description and icon, the definitions of five books, and a database step that adds file columns
' to the documents table. GetDefaultBookStruct gathers the five book definitions. Each one is
' built by its own Get...BookStructure method from a CLS_BookInfo header, a collection of template
' fields and a CLS_Template stamped with TemplateVersion. ExecuteAssemblyBookStructure runs the
' base class's structure step and then AlterTableDocumentos. Failures in the book builders,
' GetDefaultBookStruct and ExecuteAssemblyBookStructure are rethrown as new exceptions whose
' message starts with a method label.
Option Explicit On
Option Strict On
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports System.Text
Imports LORVAVEX.PROCNASA.FileHelper
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer.AssemblyStructures
    ''' <summary>
    ''' The Overrides members fill in members of CLS_AssemblyStructure. The other public methods are
    ''' the helpers that GetDefaultBookStruct and ExecuteAssemblyBookStructure call.
    ''' </summary>
    Public Class CLS_Digitalizador
        Inherits CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure


#Region "Attributes"

        ''' <summary>
        ''' This initializer value only holds until the constructor body runs. The class's single
        ''' constructor replaces it with its argument, so GetAssemblyName and GetDefaultBookStruct
        ''' always see the caller's name, or Nothing if Nothing was passed.
        ''' </summary>
        Private _AssemblyName As String = "Dalvatix"

        ''' <summary>
        ''' Descripcion del Modulo o Ensamblado segun aplique.
        ''' </summary>
        ''' <remarks></remarks>
        Private Const _AssemblyDescription As String = _
                    "Complemento Digitalizador [Paperless] para almacenamiento de documentos."


#End Region


#Region "Constants"

        ''' <summary>
        ''' All five templates built below share this value, so changing it changes the Version of
        ''' every template at once.
        ''' </summary>
        Public Const TemplateVersion = "4.0.2.2"   '4.0.2.2
        Private Const CppInstaller As String = "vcredist_x86.exe"
        Private Const OpenSSLInstaller As String = "Win32OpenSSL_Light-0_9_8i.exe"
        Private Const OpenSSLExecutablePath As String = "C:\OpenSSL\bin\openssl.exe"

        Private Const DalvatixDefaultImageFile As String = "FondoDalvatix.jpg"

#End Region


        ''' <summary>
        ''' The name given here is what GetAssemblyName returns. It is also the assembly name that
        ''' every CLS_BookStructure built by GetDefaultBookStruct carries.
        ''' </summary>
        Public Sub New(ByVal AssemblyName As String)
            _AssemblyName = AssemblyName
        End Sub


#Region "Inherited.Methods"


        ''' <summary>
        ''' CoreFoundation.eBook.BusinessLayer.AssemblyStructures.CLS_AssemblyStructure
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ExecuteAssemblyBookStructure() As Integer
            ' Order matters: the base structure step runs first and AlterTableDocumentos second,
            ' so the column additions act on the documents header table as it stands after the
            ' base step. If either call throws, the caller gets a new exception whose message is
            ' this method's label followed by the original message. The original exception object
            ' is not attached as an inner exception, so its type and stack are lost.
            Try
                ' -----------------------------------------------------------------------------
                MyBase.ExecuteAssemblyBookStructure()
                ' ------------------------------------------------------------------------
                AlterTableDocumentos()

                ' Nothing converted to Integer is 0, so every successful run returns 0. The value
                ' returned by the base call is not used.
                Return Nothing
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Digitalizador.ExecuteAssemblyBookStructure: {0}", ex.Message)
                Throw New Exception(msg)
            End Try
        End Function


        ''' <summary>
        ''' Devuelve una cadena con la descripcion para 
        ''' cada una de sus clases hijas.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Required</remarks>
        Public Overrides Function GetAssemblyDescription() As String
            Return CLS_Digitalizador._AssemblyDescription
        End Function


        ''' <summary>
        ''' Devuelve el icono/imagen representativo del modulo o ensamblado.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetAssemblyIcon() As Drawing.Image
            Return My.Resources.validanet_02
        End Function


        ''' <summary>
        ''' Devuelve una cadena con el nombre corto del modulo o ensamblado.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Required</remarks>
        Public Overrides Function GetAssemblyName() As String
            ' This returns the constructor's argument, not My.Resources.AssemblyName, which the
            ' book builders put in ModuleName; the two come from separate sources and can differ.
            Return Me._AssemblyName
        End Function


        ''' <summary>
        ''' Devuelve la url del sitio oficial del la solucion completa o particular del ensamblado
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetAssemblyUrl() As String
            Return "http://www.producto.example"
        End Function


        ''' <summary>
        ''' CoreFoundation.eBook.BusinessLayer.AssemblyStructures.CLS_AssemblyStructure
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Required</remarks>
        Public Overrides Function GetDefaultBookStruct() As System.Collections.Generic.List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
            ' The list is filled in a fixed order: configuration, parent documents, document
            ' types, documents, notes. If any builder throws, no list is returned at all, not even
            ' a partial one.
            Dim coll As New List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
            Try

                ' The field is passed explicitly because each builder declares a parameter also
                ' named _AssemblyName, and that parameter hides the field inside the builder.
                coll.Add(GetDigitalConfiguracionBookStructure(_AssemblyName))
                coll.Add(GetDocumentosPadreBookStructure(_AssemblyName))
                coll.Add(GetTipoDocumentosBookStructure(_AssemblyName))
                'DIGITAL_Documentos
                coll.Add(GetDigitalDocumentosBookStructure(_AssemblyName))
                'DIGITAL_Notes
                coll.Add(GetNotasObservacionesBookStructure(_AssemblyName))

                Return coll

            Catch ex As Exception
                ' Messages nest. For example, a failure inside GetTipoDocumentosBookStructure
                ' reaches the caller as "CLS_AssemblyStructure.GetDefaultBookStruct:
                ' Digital.GetTipoDocumentosBookStructure: " followed by the original message.
                Dim msg As String = String.Format("CLS_AssemblyStructure.GetDefaultBookStruct: {0}", ex.Message)
                Throw New Exception(msg)
            End Try
        End Function


#End Region

        ''' <summary>
        ''' Creado: 14/Mayo/2014
        ''' </summary>
        ''' <param name="_AssemblyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDigitalConfiguracionBookStructure(ByVal _AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' Builds the configuration book with two optional free-text fields, an input directory
            ' and a file extension. Both are 500 characters long and 500 wide and both have
            ' TabIndex 0; they are stacked 20 units apart on the Y axis.
            Try
                Dim bookdescription As String = "Book para almacenar configuracion de Digitalizador."
                Dim myBook As New CLS_BookInfo
                With myBook
                    ' Both folio counters start at 1 in every book this class builds.
                    .ActualFolio = 1
                    .InitialFolio = 1
                    ' The login is read from the global gUsuario when the builder runs, so each
                    ' call stamps whoever is logged in at that moment.
                    .LastUser = gUsuario.Login
                    .Name = "DIGITAL_Config"
                    .Description = "Digitalizador Configuracion"
                    .Status = CLS_BookInfo.eStatus.Active
                    .IsForModule = True
                    ' ModuleName comes from the resource string, while the _AssemblyName parameter
                    ' goes only to the CLS_BookStructure constructor at the end of the method.
                    .ModuleName = My.Resources.AssemblyName
                End With


                ' Fields are added in display order, and Coord_Y grows by 20 per field. Field n,
                ' counting from 1, sits at Y = 20 × (n − 1); here that gives 0 and 20, and in the
                ' eight-field documents book it runs up to 140.
                Dim fields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
                Dim field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                'Directorio de entrada
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 0
                    .Description = "Directorio [Entrada]"
                    .Documentation = "Directorio de entrada de la Interfaz"
                    .FieldName = "DirectorioEntrada"
                    .FieldType = "TEXTO"
                    .isMandatory = False
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 0
                    .Width = 500
                End With
                fields.Add(field)
                'Tipo de archivo
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 20
                    .Description = "Tipo archivo [Extencion]"
                    .Documentation = "Extencion de los archivos a procesar"
                    .FieldName = "FileExtension"
                    .FieldType = "TEXTO"
                    .isMandatory = False
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 0
                    .Width = 500
                End With
                fields.Add(field)

                ' The template is labelled with the book name and stamped with TemplateVersion.
                ' The same three steps (book header, field collection, template) end every builder
                ' in this class.
                Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                With template
                    .Description = myBook.Name
                    .Fields = fields
                    .Version = TemplateVersion
                End With

                ' The arguments go in this order: assembly name, book header, book description
                ' text, template.
                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(_AssemblyName, myBook, bookdescription, template)

            Catch ex As Exception
                Dim msg As String = "Digital.GetDigitalConfigBookStructure: " & ex.Message
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Builds the parent-document book with two mandatory fields. Clave is a 50-character CLAVE
        ''' key drawn 112 wide, and Descripcion is 500-character text; TabIndex 0 and 10 follow
        ''' their vertical order.
        ''' </summary>
        Public Function GetDocumentosPadreBookStructure(ByVal _AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Try
                Dim bookdescription As String = "Book para almacenar la configuración de Documentos padre."
                Dim myBook As New CLS_BookInfo
                With myBook
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = gUsuario.Login
                    .Name = "DIGITAL_DoctosPadre"
                    .Description = "Digitalizador Documentos Padre"
                    .Status = CLS_BookInfo.eStatus.Active
                    .IsForModule = True
                    .ModuleName = My.Resources.AssemblyName
                End With

                Dim fields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
                Dim field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                'Clave
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 0
                    .Description = "Clave"
                    .Documentation = "Clave del Documento"
                    .FieldName = "Clave"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 0
                    .Width = 112
                End With
                fields.Add(field)
                'Descripcion
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 20
                    .Description = "Descripcion"
                    .Documentation = "Descripcion del Documento"
                    .FieldName = "Descripcion"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 10
                    .Width = 500
                End With
                fields.Add(field)

                Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                With template
                    .Description = myBook.Name
                    .Fields = fields
                    .Version = TemplateVersion
                End With

                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(_AssemblyName, myBook, bookdescription, template)

            Catch ex As Exception
                Dim msg As String = "Digital.GetDocumentosPadreBookStructure: " & ex.Message
                Throw New Exception(msg)
            End Try
        End Function


        ''' <summary>
        ''' Creado: 14/Mayo/2014
        ''' </summary>
        ''' <param name="_AssemblyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetTipoDocumentosBookStructure(ByVal _AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' Builds the document-type book with four mandatory fields. ClavePadre and ClaveDocto
            ' use the same field names as fields in the documents book. Coord_Y runs 0, 20, 40, 60
            ' and TabIndex runs 0, 10, 20, 30, so the tab order matches the vertical layout.
            Try
                Dim bookdescription As String = "Book para almacenar la configuración de Tipos de Dctos"
                Dim myBook As New CLS_BookInfo
                With myBook
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = gUsuario.Login
                    .Name = "DIGITAL_DoctosTipos"
                    .Description = "Digitalizador Tipos de Documentos"
                    .Status = CLS_BookInfo.eStatus.Active
                    .IsForModule = True
                    .ModuleName = My.Resources.AssemblyName
                End With


                Dim fields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
                Dim field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                'ClavePadre
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 0
                    .Description = "ClavePadre"
                    .Documentation = "Clave Docto Padre"
                    .FieldName = "ClavePadre"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 0
                    .Width = 112
                End With
                fields.Add(field)
                'ClaveDocto
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 20
                    .Description = "ClaveDocto"
                    .Documentation = "Clave Docto"
                    .FieldName = "ClaveDocto"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 10
                    .Width = 112
                End With
                fields.Add(field)
                'Descripcion
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 40
                    .Description = "Descripcion"
                    .Documentation = "Descripcion del Documento"
                    .FieldName = "Descripcion"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 20
                    .Width = 500
                End With
                fields.Add(field)
                'ClaveEquivalenc
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 60
                    ' ClaveEquivalenc is a 50-character CLAVE like the other keys here. It is the
                    ' only field that appears in the document-type book and in no other book built
                    ' in this class.
                    .Description = "ClaveEquivalenc"
                    .Documentation = "Clave Equivalencia ERP"
                    .FieldName = "ClaveEquivalenc"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 30
                    .Width = 112
                End With
                fields.Add(field)

                Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                With template
                    .Description = myBook.Name
                    .Fields = fields
                    .Version = TemplateVersion
                End With

                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(_AssemblyName, myBook, bookdescription, template)

            Catch ex As Exception
                Dim msg As String = "Digital.GetTipoDocumentosBookStructure: " & ex.Message
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Creado: 14/Mayo/2014
        ''' </summary>
        ''' <param name="_AssemblyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDigitalDocumentosBookStructure(ByVal _AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' Builds the documents book with eight fields, all of them mandatory. Six are
            ' 50-character CLAVE keys 112 wide, FileFullName is 500-character text, and
            ' Observaciones is 4000-character text. Coord_Y steps from 0 to 140 in 20s. TabIndex
            ' goes 0, 5, 10, 15, 20 and then 30, 40, 50, which keeps the tab order the same as the
            ' vertical order.
            Try
                Dim bookdescription As String = "Book para almacenar los Documentos digitales"
                Dim myBook As New CLS_BookInfo
                With myBook
                    .ActualFolio = 1
                    .InitialFolio = 1
                    .LastUser = gUsuario.Login
                    .Name = "DIGITAL_Documentos"
                    .Description = "Digitalizador de Documentos"
                    .Status = CLS_BookInfo.eStatus.Active
                    .IsForModule = True
                    .ModuleName = My.Resources.AssemblyName
                End With


                Dim fields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
                Dim field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                'ClavePropietario
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 0
                    .Description = "ClavePropietario"
                    .Documentation = "Clave [RFC] del Emisor"
                    .FieldName = "ClavePropietario"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 0
                    .Width = 112
                End With
                fields.Add(field)
                'NoControl
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 20
                    .Description = "No. de Control"
                    .Documentation = "Numero de Control del Documento."
                    .FieldName = "NoControl"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 5
                    .Width = 112
                End With
                fields.Add(field)
                'NoOrden
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 40
                    .Description = "No. de Orden"
                    .Documentation = "Numero de Orden del Documento."
                    .FieldName = "NoOrden"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 10
                    .Width = 112
                End With
                fields.Add(field)
                'NoRemision
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 60
                    .Description = "No. de Remision"
                    .Documentation = "Numero de Remision del Documento."
                    .FieldName = "NoRemision"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 15
                    .Width = 112
                End With
                fields.Add(field)
                'ClaveDocto
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 80
                    .Description = "ClaveDocto"
                    .Documentation = "Clave Docto"
                    .FieldName = "ClaveDocto"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 20
                    .Width = 112
                End With
                fields.Add(field)
                'ClavePadre
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 100
                    .Description = "ClavePadre"
                    .Documentation = "Clave Padre"
                    .FieldName = "ClavePadre"
                    .FieldType = "CLAVE"
                    .isMandatory = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 30
                    .Width = 112
                End With
                fields.Add(field)
                'FileFullName
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 120
                    .Description = "FileFullName"
                    ' Only the file's path is kept in the template. The file's bytes, its size and
                    ' the checked flag go into the FileData, FileSize and IsChecked columns that
                    ' AlterTableDocumentos adds directly to the table.
                    .Documentation = "Ruta completa del archivo digitalizado."
                    .FieldName = "FileFullName"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 40
                    .Width = 500
                End With
                fields.Add(field)
                'Observaciones
                field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With field
                    .Coord_X = 0
                    .Coord_Y = 140
                    .Description = "Observaciones"
                    .Documentation = "Observaciones"
                    .FieldName = "Observaciones"
                    .FieldType = "TEXTO"
                    .isMandatory = True
                    ' At 4000 characters and width 700, this is the largest field in the book, and
                    ' it is still marked mandatory.
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"c
                    .TabIndex = 50
                    .Width = 700
                End With
                fields.Add(field)

                Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                With template
                    .Description = myBook.Name
                    .Fields = fields
                    .Version = TemplateVersion
                End With

                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(_AssemblyName, myBook, bookdescription, template)

            Catch ex As Exception
                Dim msg As String = "Digital.GetDigitalDocumentosBookStructure: " & ex.Message
                Throw New Exception(msg)
            End Try
        End Function


        ''' <summary>
        ''' Creado: 14/Mayo/2014
        ''' </summary>
        ''' <param name="_AssemblyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNotasObservacionesBookStructure(ByVal _AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' Builds the notes book, which ties each observation to a document through
            ' ClavePropietario, NoControl and the numeric DocumentoId. The inner Catch adds the
            ' label. The outer Catch rethrows that same exception object, so callers see the same
            ' kind of labelled message as from the other builders.
            Try
                Try
                    Dim bookdescription As String = "Book para almacenar las Notas/Observaciones de cada Documentos"
                    Dim myBook As New CLS_BookInfo
                    With myBook
                        .ActualFolio = 1
                        .InitialFolio = 1
                        .LastUser = gUsuario.Login
                        .Name = "DIGITAL_Notes"
                        .Description = "Notas de Documentos"
                        .Status = CLS_BookInfo.eStatus.Active
                        .IsForModule = True
                        .ModuleName = My.Resources.AssemblyName
                    End With


                    Dim fields As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
                    Dim field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                    'ClavePropietario
                    field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                    With field
                        .Coord_X = 0
                        .Coord_Y = 0
                        .Description = "ClavePropietario"
                        .Documentation = "Clave [RFC] del Emisor"
                        .FieldName = "ClavePropietario"
                        .FieldType = "CLAVE"
                        .isMandatory = True
                        .Length = 50
                        .Letter = ""
                        .Read_Only = False
                        .SectionType = "E"c
                        .TabIndex = 0
                        .Width = 112
                    End With
                    fields.Add(field)
                    'NoControl
                    field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                    With field
                        .Coord_X = 0
                        .Coord_Y = 20
                        .Description = "No. de Control"
                        .Documentation = "Numero de Control del Documento."
                        .FieldName = "NoControl"
                        .FieldType = "CLAVE"
                        .isMandatory = True
                        .Length = 50
                        .Letter = ""
                        .Read_Only = False
                        .SectionType = "E"c
                        .TabIndex = 5
                        .Width = 112
                    End With
                    fields.Add(field)
                    'Id del Documento
                    field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                    ' Across the four books outside the configuration book, DocumentoId is the
                    ' only optional field. It is also the only NUMERO field and the only field
                    ' with a non-empty Letter, which here is "A".
                    With field
                        .Coord_X = 0
                        .Coord_Y = 40
                        .Description = "Id (NUM_DOC) del Documento"
                        .Documentation = "Id del Documento."
                        .FieldName = "DocumentoId"
                        .FieldType = "NUMERO"
                        .isMandatory = False
                        .Length = 50
                        .Letter = "A"
                        .Read_Only = False
                        .SectionType = "E"c
                        .TabIndex = 10
                        .Width = 112
                    End With
                    fields.Add(field)
                    'Observaciones
                    field = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                    With field
                        .Coord_X = 0
                        .Coord_Y = 60
                        .Description = "Observaciones"
                        .Documentation = "Observaciones"
                        .FieldName = "Observaciones"
                        .FieldType = "TEXTO"
                        .isMandatory = True
                        .Length = 4000
                        .Letter = ""
                        .Read_Only = False
                        .SectionType = "E"c
                        .TabIndex = 15
                        .Width = 700
                    End With
                    fields.Add(field)

                    Dim template As New CoreFoundation.eBook.BusinessLayer.CLS_Template
                    With template
                        .Description = myBook.Name
                        .Fields = fields
                        .Version = TemplateVersion
                    End With

                    Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(_AssemblyName, myBook, bookdescription, template)

                Catch ex As Exception
                    Dim msg As String = "Digital.GetNotasObservacionesBookStructure: " & ex.Message
                    Throw New Exception(msg)
                End Try

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Adds the FileSize (float), FileData (image) and IsChecked (bit) columns to the documents
        ''' header table when they are missing. These columns sit beside the template fields rather
        ''' than inside the DIGITAL_Documentos template. The three checks and their ALTERs go to the
        ''' server as one T-SQL batch over the system connection string.
        ''' </summary>
        Public Sub AlterTableDocumentos()
            Try

                Dim book As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

                Dim fileSize = "FileSize"
                Dim fileSizeType = "float"
                Dim fileData = "FileData"
                Dim fileDataType = "image"
                Dim isChecked = "IsChecked"
                Dim isCheckedType = "bit"

                ' The physical table name comes from CLS_MAESTRA for this book name. It is used
                ' both as a quoted literal in each existence check and as the target of each ALTER
                ' TABLE.
                Dim TableName = book.GetHeaderTableName("Digital_Documentos")

                Dim strBuilder As New StringBuilder()

                ' Each column has its own guard: the INFORMATION_SCHEMA.COLUMNS lookup matches on
                ' table and column name, and the ALTER runs only when that lookup finds no row. A
                ' second run therefore adds nothing. If only FileData is missing, only the second
                ' block alters the table.
                strBuilder.AppendLine(String.Format("if (not exists(select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))) ", TableName, fileSize))
                strBuilder.AppendLine("begin ")
                strBuilder.AppendLine(String.Format("     ALTER TABLE {0} ADD {1} {2} ", TableName, fileSize, fileSizeType))
                strBuilder.AppendLine("end")

                strBuilder.AppendLine(String.Format("if (not exists(select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))) ", TableName, fileData))
                strBuilder.AppendLine("begin ")
                strBuilder.AppendLine(String.Format("     ALTER TABLE {0} ADD {1} {2} ", TableName, fileData, fileDataType))
                strBuilder.AppendLine("end")

                strBuilder.AppendLine(String.Format("if (not exists(select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))) ", TableName, isChecked))
                strBuilder.AppendLine("begin ")
                ' IsChecked is the only one of the three columns with a default, so later inserts
                ' that leave it out store 0.
                strBuilder.AppendLine(String.Format("     ALTER TABLE {0} ADD {1} {2} DEFAULT 0", TableName, isChecked, isCheckedType))
                strBuilder.AppendLine("end")

                SqlHelper.ExecuteNonQuery(strBuilder.ToString(), CONFIG.SystemConnectionString)

            Catch ex As Exception
                ' The exception is rethrown as it is, with no label; ExecuteAssemblyBookStructure
                ' then adds its own prefix to the message.
                Throw ex
            End Try


        End Sub

    End Class

End Namespace
