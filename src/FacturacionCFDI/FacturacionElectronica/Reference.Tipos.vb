Option Strict Off
Option Explicit On

Imports System
Imports System.Xml.Serialization

Namespace FacturacionElectronica

    '''<summary>
    ''' Un concepto del comprobante.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class Concepto

        ''' <summary>
        ''' Quantity is kept as a Double, so fractional amounts such as 2.5 fit. It is 0 until set,
        ''' and since its property has no nullability attribute, the value is always written out, 0
        ''' included.
        ''' </summary>
        Private cantidadField As Double

        ''' <summary>
        ''' Backs descripcion. Left as Nothing, it is written as an element marked xsi:nil="true"
        ''' because of the property's IsNullable attribute; it is not dropped from the output.
        ''' </summary>
        Private descripcionField As String

        ''' <summary>
        ''' Nothing in this class derives the line amount from cantidad and valorUnitario. If a
        ''' caller sets cantidad 3 and valorUnitario 10, importe stays 0 until the caller assigns 30
        ''' itself.
        ''' </summary>
        Private importeField As Double

        ''' <summary>
        ''' Held as a string, so identifiers with leading zeros or letters keep their exact text.
        ''' </summary>
        Private noIdentificacionField As String

        Private unidadField As String

        ''' <summary>
        ''' Unit price as a binary Double. 0.1 + 0.2 yields 0.30000000000000004, so a price built by
        ''' adding decimals carries that error into the serialized value unless the caller rounds it
        ''' before assigning.
        ''' </summary>
        Private valorUnitarioField As Double

        ''' <summary>
        ''' A plain get and set with no checks. Negative values, 0 and NaN are stored and sent
        ''' exactly as given.
        ''' </summary>
        Public Property cantidad() As Double
            Get
                Return Me.cantidadField
            End Get
            Set
                Me.cantidadField = value
            End Set
        End Property

        ''' <summary>
        ''' IsNullable:=true makes XmlSerializer write a Nothing description as an explicit nil
        ''' element instead of leaving the element out. Every string member of these types carries
        ''' the same attribute.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property descripcion() As String
            Get
                Return Me.descripcionField
            End Get
            Set
                Me.descripcionField = value
            End Set
        End Property

        ''' <summary>
        ''' A pass-through like the other Double members. A consumer gets only what the caller
        ''' stored here; no total is recomputed on read.
        ''' </summary>
        Public Property importe() As Double
            Get
                Return Me.importeField
            End Get
            Set
                Me.importeField = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing is written as a nil element here, the same as descripcion.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noIdentificacion() As String
            Get
                Return Me.noIdentificacionField
            End Get
            Set
                Me.noIdentificacionField = value
            End Set
        End Property

        ''' <summary>
        ''' The unit text is passed through unchanged; no list of allowed units is checked.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property unidad() As String
            Get
                Return Me.unidadField
            End Get
            Set
                Me.unidadField = value
            End Set
        End Property

        ''' <summary>
        ''' Multiplying this by cantidad is left to the caller. For example, 2 × 10.5 = 21 has to be
        ''' stored in importe by hand.
        ''' </summary>
        Public Property valorUnitario() As Double
            Get
                Return Me.valorUnitarioField
            End Get
            Set
                Me.valorUnitarioField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' El emisor: RFC, nombre, regímenes y domicilios.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class Emisor

        ''' <summary>
        ''' Typed TUbicacionFiscal, while expedidoEn uses TUbicacion. The two types have the same
        ''' ten member names but are distinct classes, so one cannot be assigned to the other.
        ''' Reusing an address means copying it field by field.
        ''' </summary>
        Private domicilioFiscalField As TUbicacionFiscal

        ''' <summary>
        ''' Nothing here produces a nil element for expedidoEn. The emitter's other members are
        ''' still written.
        ''' </summary>
        Private expedidoEnField As TUbicacion

        ''' <summary>
        ''' The emitter's name is stored and serialized as given, with no trimming or length check.
        ''' </summary>
        Private nombreField As String

        ''' <summary>
        ''' An array of RegimenFiscal that stays Nothing until a caller assigns one. Each element
        ''' wraps a single regimen string.
        ''' </summary>
        Private regimenFiscalField As RegimenFiscal()

        Private rfcField As String

        ''' <summary>
        ''' A nil domicilioFiscal is written as a nil element, not as an empty address with ten nil
        ''' children.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property domicilioFiscal() As TUbicacionFiscal
            Get
                Return Me.domicilioFiscalField
            End Get
            Set
                Me.domicilioFiscalField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property expedidoEn() As TUbicacion
            Get
                Return Me.expedidoEnField
            End Get
            Set
                Me.expedidoEnField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property nombre() As String
            Get
                Return Me.nombreField
            End Get
            Set
                Me.nombreField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlArray IsNullable:=true writes a Nothing array as a nil regimenFiscal element.
        ''' XmlArrayItem("item") names each entry item, so an array of two RegimenFiscal objects
        ''' becomes a regimenFiscal element with two item children, each holding one regimen.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", IsNullable:=false)>  _
        Public Property regimenFiscal() As RegimenFiscal()
            Get
                Return Me.regimenFiscalField
            End Get
            Set
                Me.regimenFiscalField = value
            End Set
        End Property

        ''' <summary>
        ''' The RFC is kept as plain text; this class checks neither its length nor its pattern.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property rfc() As String
            Get
                Return Me.rfcField
            End Get
            Set
                Me.rfcField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' Domicilio fiscal del emisor.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class TUbicacionFiscal

        ''' <summary>
        ''' Every address part is a string. Values such as numbers or postal codes keep their exact
        ''' text; for example, "01000" stays five characters instead of becoming the number 1000.
        ''' </summary>
        Private calleField As String

        ''' <summary>
        ''' Keeping the postal code as a string preserves leading zeros. A numeric type would lose
        ''' them when written to XML.
        ''' </summary>
        Private codigoPostalField As String

        Private coloniaField As String

        Private estadoField As String

        Private localidadField As String

        Private municipioField As String

        Private noExteriorField As String

        Private noInteriorField As String

        Private paisField As String

        ''' <summary>
        ''' The free-text reference to the address; Nothing is sent as nil like the other members.
        ''' </summary>
        Private referenciaField As String

        ''' <summary>
        ''' Each of the ten properties below has the same shape: a getter and setter over its field,
        ''' plus IsNullable:=true. An address with only calle set still writes nine nil elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property calle() As String
            Get
                Return Me.calleField
            End Get
            Set
                Me.calleField = value
            End Set
        End Property

        ''' <summary>
        ''' No format is enforced; any text, including letters, is accepted and sent unchanged.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property codigoPostal() As String
            Get
                Return Me.codigoPostalField
            End Get
            Set
                Me.codigoPostalField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property colonia() As String
            Get
                Return Me.coloniaField
            End Get
            Set
                Me.coloniaField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property estado() As String
            Get
                Return Me.estadoField
            End Get
            Set
                Me.estadoField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property localidad() As String
            Get
                Return Me.localidadField
            End Get
            Set
                Me.localidadField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property municipio() As String
            Get
                Return Me.municipioField
            End Get
            Set
                Me.municipioField = value
            End Set
        End Property

        ''' <summary>
        ''' Exterior and interior numbers are strings, so values mixing digits and letters are
        ''' stored as typed.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noExterior() As String
            Get
                Return Me.noExteriorField
            End Get
            Set
                Me.noExteriorField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noInterior() As String
            Get
                Return Me.noInteriorField
            End Get
            Set
                Me.noInteriorField = value
            End Set
        End Property

        ''' <summary>
        ''' The country is free text; nothing maps it to a code or checks it against a list.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property pais() As String
            Get
                Return Me.paisField
            End Get
            Set
                Me.paisField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property referencia() As String
            Get
                Return Me.referenciaField
            End Get
            Set
                Me.referenciaField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' Domicilio de expedición o del receptor.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class TUbicacion

        ''' <summary>
        ''' The same ten string fields as TUbicacionFiscal, under a separate type. Emisor.expedidoEn
        ''' and Receptor.domicilio both use this one.
        ''' </summary>
        Private calleField As String

        Private codigoPostalField As String

        Private coloniaField As String

        Private estadoField As String

        Private localidadField As String

        Private municipioField As String

        Private noExteriorField As String

        Private noInteriorField As String

        Private paisField As String

        Private referenciaField As String

        ''' <summary>
        ''' As in TUbicacionFiscal, a Nothing street is written as a nil element rather than
        ''' omitted.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property calle() As String
            Get
                Return Me.calleField
            End Get
            Set
                Me.calleField = value
            End Set
        End Property

        ''' <summary>
        ''' Held as text so leading zeros survive serialization; for example, "06600" keeps its
        ''' first zero.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property codigoPostal() As String
            Get
                Return Me.codigoPostalField
            End Get
            Set
                Me.codigoPostalField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property colonia() As String
            Get
                Return Me.coloniaField
            End Get
            Set
                Me.coloniaField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property estado() As String
            Get
                Return Me.estadoField
            End Get
            Set
                Me.estadoField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property localidad() As String
            Get
                Return Me.localidadField
            End Get
            Set
                Me.localidadField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property municipio() As String
            Get
                Return Me.municipioField
            End Get
            Set
                Me.municipioField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noExterior() As String
            Get
                Return Me.noExteriorField
            End Get
            Set
                Me.noExteriorField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noInterior() As String
            Get
                Return Me.noInteriorField
            End Get
            Set
                Me.noInteriorField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property pais() As String
            Get
                Return Me.paisField
            End Get
            Set
                Me.paisField = value
            End Set
        End Property

        ''' <summary>
        ''' The last member of the address; it follows the same nil rule as the other nine.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property referencia() As String
            Get
                Return Me.referenciaField
            End Get
            Set
                Me.referenciaField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' Un régimen fiscal del emisor.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class RegimenFiscal

        ''' <summary>
        ''' The single string inside each RegimenFiscal item. Several regimes need several
        ''' RegimenFiscal objects in Emisor.regimenFiscal, not one joined string.
        ''' </summary>
        Private regimenField As String

        ''' <summary>
        ''' A Nothing regimen produces an item element whose regimen child is nil, not a missing
        ''' item.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property regimen() As String
            Get
                Return Me.regimenField
            End Get
            Set
                Me.regimenField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' El receptor y su domicilio.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class Receptor

        ''' <summary>
        ''' The receiver's address reuses TUbicacion, the same type as Emisor.expedidoEn. An object
        ''' of that type can be assigned to either member directly.
        ''' </summary>
        Private domicilioField As TUbicacion

        Private nombreField As String

        ''' <summary>
        ''' The receiver's RFC is plain text, with no format check in this class.
        ''' </summary>
        Private rfcField As String

        ''' <summary>
        ''' A nil domicilio is written as a single nil element when the receiver has no address.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property domicilio() As TUbicacion
            Get
                Return Me.domicilioField
            End Get
            Set
                Me.domicilioField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property nombre() As String
            Get
                Return Me.nombreField
            End Get
            Set
                Me.nombreField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property rfc() As String
            Get
                Return Me.rfcField
            End Get
            Set
                Me.rfcField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' Totales de impuestos y los traslados.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class Impuestos

        ''' <summary>
        ''' Total withheld tax, kept apart from any list. This type holds no withholding entries, so
        ''' the caller supplies this number directly, and 0 is written when it is not set.
        ''' </summary>
        Private totalImpuestosRetenidosField As Double

        ''' <summary>
        ''' Not computed from traslados. With two entries of importe 16 and 8, this stays 0 until
        ''' the caller stores 24, so the two can disagree if either is changed alone.
        ''' </summary>
        Private totalImpuestosTrasladadosField As Double

        ''' <summary>
        ''' An array of Traslado that is Nothing until assigned. It is serialized under the same
        ''' item naming used for regimenFiscal.
        ''' </summary>
        Private trasladosField As Traslado()

        Public Property totalImpuestosRetenidos() As Double
            Get
                Return Me.totalImpuestosRetenidosField
            End Get
            Set
                Me.totalImpuestosRetenidosField = value
            End Set
        End Property

        Public Property totalImpuestosTrasladados() As Double
            Get
                Return Me.totalImpuestosTrasladadosField
            End Get
            Set
                Me.totalImpuestosTrasladadosField = value
            End Set
        End Property

        ''' <summary>
        ''' A Nothing array becomes a nil traslados element. Each Traslado in the array becomes an
        ''' item child, so three entries give three item elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", IsNullable:=false)>  _
        Public Property traslados() As Traslado()
            Get
                Return Me.trasladosField
            End Get
            Set
                Me.trasladosField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' Un impuesto trasladado.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class Traslado

        ''' <summary>
        ''' The tax amount for this entry as a Double. It is not derived from tasa, so the caller
        ''' keeps the two consistent.
        ''' </summary>
        Private importeField As Double

        ''' <summary>
        ''' The tax name or code as text; no list of allowed values is checked here.
        ''' </summary>
        Private impuestoField As String

        ''' <summary>
        ''' The rate as a Double with no range check. Whatever scale the caller uses is sent as is,
        ''' and importe is not recalculated from it.
        ''' </summary>
        Private tasaField As Double

        ''' <summary>
        ''' A plain pass-through. Setting tasa later does not change a stored importe.
        ''' </summary>
        Public Property importe() As Double
            Get
                Return Me.importeField
            End Get
            Set
                Me.importeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property impuesto() As String
            Get
                Return Me.impuestoField
            End Get
            Set
                Me.impuestoField = value
            End Set
        End Property

        Public Property tasa() As Double
            Get
                Return Me.tasaField
            End Get
            Set
                Me.tasaField = value
            End Set
        End Property
    End Class

    '''<summary>
    ''' Impuestos locales del comprobante (sin datos que envíe clsGenerar).
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Partial Public Class ImpuestosLocales
    End Class

    ''' <summary>
    ''' The handler signature for the completion event of an asynchronous generarCFDI call. Its
    ''' typed arguments let a handler read e.Result as a String without casting.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub generarCFDICompletedEventHandler(ByVal sender As Object, ByVal e As generarCFDICompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class generarCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The return values of the finished call, stored as Objects. Only index 0 is read, and the
        ''' Result property converts it to its declared type.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Passes the error, cancellation flag and caller state to AsyncCompletedEventArgs, then
        ''' keeps the result array. Being Friend, it can only be created from inside this assembly.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reading Result on a failed or cancelled call throws instead of returning a value.
        ''' Handlers that do not want an exception should check e.Error and e.Cancelled first.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
                ' cancelled. If the call failed, it throws TargetInvocationException wrapping
                ' e.Error. The results array is touched only when neither happened.
                Me.RaiseExceptionIfNecessary
                ' CType of a String element returns it unchanged, and Nothing stays Nothing. An
                ' empty results array throws IndexOutOfRangeException here.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The completion delegate for the asynchronous getXMLCFDI call; its args expose the result as
    ''' a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub getXMLCFDICompletedEventHandler(ByVal sender As Object, ByVal e As getXMLCFDICompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getXMLCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Same construction as generarCFDICompletedEventArgs: the base class keeps the error,
        ''' cancellation flag and state, and this class keeps the result array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Returns the String at index 0 after the same error and cancellation check.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The completion delegate for the asynchronous getXMLFileCFDI call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub getXMLFileCFDICompletedEventHandler(ByVal sender As Object, ByVal e As getXMLFileCFDICompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getXMLFileCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Reads results(0) as a String. A Nothing result passes through as Nothing, not as an
        ''' error.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The completion delegate for the asynchronous getXmlPool call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub getXmlPoolCompletedEventHandler(ByVal sender As Object, ByVal e As getXmlPoolCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getXmlPoolCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Throws on a cancelled or failed call, and otherwise returns the first result cast to
        ''' String.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The completion delegate for the asynchronous cancelarFacturaCFDI call, whose result is an
    ''' Integer rather than a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub cancelarFacturaCFDICompletedEventHandler(ByVal sender As Object, ByVal e As cancelarFacturaCFDICompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class cancelarFacturaCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' The result is typed Integer, so a handler gets a number rather than text.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to Integer unboxes the first result. If that element is Nothing, VB
                ' converts it to 0, so a missing value reads the same as a returned 0.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The completion delegate for the asynchronous verificaCFDI call, which also returns an
    ''' Integer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub verificaCFDICompletedEventHandler(ByVal sender As Object, ByVal e As verificaCFDICompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class verificaCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Same check-then-read pattern as the other args classes. A Nothing result again comes
        ''' back as 0.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The completion delegate for the asynchronous getFoliosRestantesCFDI call, whose Integer
    ''' result is read through e.Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub getFoliosRestantesCFDICompletedEventHandler(ByVal sender As Object, ByVal e As getFoliosRestantesCFDICompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getFoliosRestantesCFDICompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Converts results(0) to Integer after RaiseExceptionIfNecessary. For example, a boxed 15
        ''' returns 15, and Nothing returns 0, so a caller cannot tell a missing value from a zero
        ''' count.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class

End Namespace
