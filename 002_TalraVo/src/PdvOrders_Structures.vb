' Declares the data shapes used for restaurant orders, an audit summary, ticket sales, supplier
' purchases, catalogs, purchase orders, and stock entries and exits; the module itself has no
' logic. Most areas follow one pattern: a wrapper class carries status, msg and usually success,
' and has one property pointing at a payload class that holds lists of line objects. Every member
' is an auto-property with no initializer, so reference-typed members, lists included, start as
' Nothing and must be assigned before items are added. Money and quantities use Decimal, so a sum
' such as 0.1 + 0.2 comes out exactly 0.3.
Imports TalraVo.miscClass
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports Newtonsoft


''' <summary>
''' Because this is a Module, other code in the project can name the nested classes without the
''' PdvOrders_Structures prefix.
''' </summary>
Public Module PdvOrders_Structures

    '//Clases de salidas
    'Ordenes de restaurante
    Class OrdersResponse
        ''' <summary>
        ''' Stays Nothing until assigned, so an instance created with New has no list to add tickets
        ''' to.
        ''' </summary>
        Property ticket As List(Of Orders)
    End Class
    ''' <summary>
    ''' Holds ticket as a String, while Orders keeps its ticket number as an Integer, so moving a
    ''' value between them needs a conversion.
    ''' </summary>
    Class OrdersInternal
        Property success As Boolean
        Property request As String
        Property status As String
        Property msg As String
        Property ticket As String
    End Class
    Class Orders
        Property ticket As Integer
        Property monto As Decimal
        Property forma_pago As String
        Property reservacion As String
        Property mesero As String
        Property mesa As String
        ''' <summary>
        ''' The property has the same name as the productos class, and VB still resolves the generic
        ''' argument to the class.
        ''' </summary>
        Property productos As List(Of productos)
    End Class
    Class productos
        Property plu As String
        Property cantidad As Decimal
        Property descripcion As String
        Property precio As Decimal
        ''' <summary>
        ''' monto is stored as given and nothing here derives it from cantidad times precio, so 2
        ''' items at 15.50 give 31.00 only if the caller sets it.
        ''' </summary>
        Property monto As Decimal
    End Class
    'Auditoria figital
    Class auditoriaInternal
        ''' <summary>
        ''' Unlike the other wrappers, this one has no success flag, so callers can only read status
        ''' and msg.
        ''' </summary>
        Public Property status As String
        Public Property msg As String
        Public Property audResponse As auditoria
    End Class
    Class auditoria
        Public Property status As String
        Public Property data As dataAud
    End Class
    Class dataAud
        Public Property establecimiento As String
        ''' <summary>
        ''' Date and time are kept as two unparsed strings, so their format is whatever the code
        ''' that fills them wrote.
        ''' </summary>
        Public Property fecha As String
        Public Property hora As String
        Public Property alimentos As Decimal
        Public Property bebidas As Decimal
        Public Property otros As Decimal
        Public Property alimentos_descuentos As Decimal
        Public Property bebidas_descuentos As Decimal
        Public Property otros_descuentos As Decimal
        Public Property efectivo As Decimal
        Public Property tarjeta As Decimal
        ''' <summary>
        ''' The column layout of the card breakdown is not fixed here; whoever fills the table
        ''' decides it.
        ''' </summary>
        Public Property tarjeta_contenido As DataTable
        Public Property cxc As Decimal
        Public Property cambio As Decimal
    End Class
    'Ventas Figital
    Class TicketsInternal
        Property status As String
        Property msg As String
        Property success As Boolean
        Property ticketsResponse As tickets
    End Class
    Class tickets
        Property fecha As String
        Property sucursal As String
        Property ticket As List(Of ticket)
    End Class
    Class ticket
        Property numero As Integer
        Property cambio As Decimal
        Property total As Decimal
        Property propina As Decimal
        Property localizacion As Integer
        Property barcode As String
        ''' <summary>
        ''' Payment forms are a DataTable rather than a typed list, so readers must know the column
        ''' names the producer used.
        ''' </summary>
        Property forma_pago As DataTable
    End Class
    'Compras Gestor
    Class ComprasInternal
        ''' <summary>
        ''' Carries purchase data in two shapes: the facturas list of facturaData summaries, and
        ''' comprasResponse, whose own facturas member is untyped.
        ''' </summary>
        Property status As String
        Property msg As String
        Property success As Boolean
        Property lastRun As lastRun_Data
        Property comprasResponse As compras
        Property facturas As List(Of facturaData)
    End Class
    Class compras
        Property sucursal As String
        ''' <summary>
        ''' Typed as Object, so its runtime type depends on what was assigned or how it was
        ''' deserialized; readers must check or cast it before use.
        ''' </summary>
        Property facturas As Object
    End Class
    Class factura
        Property serie As String
        Property folio As String
        Property uuid As String
        Property fecha As String
        Property proveedor As String
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
        Property contenido As List(Of contenido)
    End Class
    Class contenido
        Property cantidad As Decimal
        Property producto As String
        Property precio As Decimal
        Property iva As Decimal
        Property monto As Decimal
    End Class
    Class facturaData
        Property folio As String
        Property fecha As String
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
    End Class
    ''' <summary>
    ''' The only class here that keeps a date as DateTime rather than a string.
    ''' </summary>
    Class lastRun_Data
        Property lastCon As Integer
        Property lastDate As DateTime
        Property lastCount As Integer
    End Class
    'Catalogos Figital
    Class CatalogosInternal
        Property status As String
        Property msg As String
        Property success As Boolean
        Property catalogosResponse As catalogosContent
    End Class
    Class catalogosContent
        Property catalogos As catalogos
    End Class
    ''' <summary>
    ''' Each list is Nothing until set, so a catalog with only grupos filled leaves the other four
    ''' lists Nothing rather than empty.
    ''' </summary>
    Class catalogos
        Property grupos As List(Of grupos)
        Property selecciones As List(Of selecciones)
        Property almacenes As List(Of almacenes)
        Property clasificacion As List(Of clasificacion)
        Property insumos As List(Of insumos)
    End Class
    Class almacenes
        Property id As String
        Property descripcion As String
    End Class
    Class grupos
        Property id As String
        Property descripcion As String
    End Class
    Class selecciones
        Property id As String
        Property descripcion As String
    End Class
    Class clasificacion
        Property id As String
        Property descripcion As String
    End Class
    Class insumos
        Property id As String
        Property descripcion As String
        Property grupo As String
        ''' <summary>
        ''' Reuses the selecciones catalog class for nested selections, while grupo and
        ''' clasificacion are single strings.
        ''' </summary>
        Property seleccion As List(Of selecciones)
        Property clasificacion As String
    End Class
    'Orden de compra
    Class ordenesDeCompraInternal
        Property status As String
        Property msg As String
        Property success As Boolean
        ''' <summary>
        ''' Sits beside the typed payload as a DataTable whose columns are set by whoever fills it.
        ''' </summary>
        Property stats As DataTable
        Property ordenesDeCompraResponse As ordenesDeCompraResponse
    End Class
    Class ordenesDeCompraResponse
        Property sucursal As String
        Property fecha As String
        Property ordenes_compra As List(Of ordenDeCompra)
        Property remisiones As List(Of remision)
    End Class
    ''' <summary>
    ''' Has no iva property, unlike remision and facturaOrdenCompra, so only subtotal and total are
    ''' kept for an order.
    ''' </summary>
    Class ordenDeCompra
        Property folio As String
        Property fecha As String
        Property almacen As String
        Property almacen_nombre As String
        Property tipo_cambio As String
        Property proveedor_id As String
        Property proveedor As String
        Property proveedor_rfc As String
        Property proveedor_email As String
        Property subtotal As Decimal
        Property total As Decimal
        Property estatus As String
        Property contenido As List(Of contenidoOrdenCompra)
        ''' <summary>
        ''' Pairs each order with the invoices recorded against it, and each invoice has its own
        ''' line list.
        ''' </summary>
        Property surtidas As List(Of facturaOrdenCompra)
    End Class
    Class contenidoOrdenCompra
        Property clave As String
        Property descripcion As String
        Property cantidad As Decimal
        Property unidad As String
        Property unitario As Decimal
        Property total As Decimal
        ''' <summary>
        ''' surtido sits next to cantidad with no rule linking them, so a line with cantidad 10 and
        ''' surtido 4 is stored as is.
        ''' </summary>
        Property surtido As Decimal
    End Class
    Class facturaOrdenCompra
        Property factura As String
        Property fecha As String
        Property factura_uuid As String
        Property proveedor_id As String
        Property proveedor As String
        Property proveedor_rfc As String
        Property proveedor_email As String
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
        Property contenido As List(Of contenidoFactura)
    End Class
    Class contenidoFactura
        Property clave As String
        Property descripcion As String
        Property cantidad As Decimal
        Property unidad As String
        Property unitario As Decimal
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
    End Class
    ''' <summary>
    ''' Shares most members with ordenDeCompra, but adds remision and iva and has no estatus or
    ''' surtidas.
    ''' </summary>
    Class remision
        Property remision As String
        Property folio As String
        Property fecha As String
        Property almacen As String
        Property almacen_nombre As String
        Property tipo_cambio As String
        Property proveedor_id As String
        Property proveedor As String
        Property proveedor_rfc As String
        Property proveedor_email As String
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
        Property contenido As List(Of contenidoRemision)
    End Class
    Class contenidoRemision
        Property clave As String
        Property descripcion As String
        Property cantidad As Decimal
        Property unidad As String
        Property unitario As Decimal
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
    End Class
    'Entradas
    Class entradassalidasInternal
        ''' <summary>
        ''' Follows the same wrapper layout as ordenesDeCompraInternal, with its own stats table.
        ''' </summary>
        Property status As String
        Property msg As String
        Property success As Boolean
        Property stats As DataTable
        Property entradasSalidasResponse As entradasSalidasResponse
    End Class
    Class entradasSalidasResponse
        Property sucursal As String
        Property fecha As String
        Property entradas As List(Of entrada)
        Property salidas As List(Of salida)
    End Class
    Class entrada
        Property tipo As String
        Property sucursal As String
        Property sucursal_nombre As String
        Property sucursal_rfc As String
        Property folio As String
        Property fecha As String
        Property almacen As String
        Property almacen_nombre As String
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
        Property contenido As List(Of contenidoEntradaSalida)
    End Class
    ''' <summary>
    ''' Has the same members as entrada but is a separate class, so a salida cannot be stored in the
    ''' entradas list.
    ''' </summary>
    Class salida
        Property tipo As String
        Property sucursal As String
        Property sucursal_nombre As String
        Property sucursal_rfc As String
        Property folio As String
        Property fecha As String
        Property almacen As String
        Property almacen_nombre As String
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
        Property contenido As List(Of contenidoEntradaSalida)
    End Class
    ''' <summary>
    ''' Used by both entrada and salida; like the other line classes, nothing here ties total to
    ''' subtotal plus iva.
    ''' </summary>
    Class contenidoEntradaSalida
        Property clave As String
        Property descripcion As String
        Property unidad As String
        Property cantidad As Decimal
        Property unitario As Decimal
        Property subtotal As Decimal
        Property iva As Decimal
        Property total As Decimal
    End Class

End Module
