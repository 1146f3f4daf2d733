''' <summary>
''' Holds one person record with name, identity, contact and ubigeo fields and nine List properties
''' typed with nested classes of this type. Each list is Nothing until assigned, so callers create
''' it before adding items and check it before iterating. The nested personas_horarios, TrabajadorBE
''' and RsBE classes are declared here too, and RsBE is reached through PersonasRs. Flags are
''' Strings, and codes such as idarea and idzona are Strings while LocalesBE.IDZONA is an Integer.
''' </summary>
Public Class Persona_BE

    Public Property Abreviado As String
    Public Property Afiliados As List(Of Persona_BE.AfiliadoBE)
    Public Property Apellido_Materno As String
    Public Property Apellido_Paterno As String
    Public Property CanalVenta As List(Of Persona_BE.ClienteCanalVenta)
    Public Property centro_costo As Integer
    Public Property ClienteVendedores As List(Of Persona_BE.clienteVendedoresBE)
    Public Property Codigo_Estado As String
    Public Property Codigo_forpag As String
    ''' <summary>
    ''' Codigo_Pais is an Integer while Codigo_ubigeo_pais is a String; they are separate values.
    ''' </summary>
    Public Property Codigo_Pais As Integer
    Public Property Codigo_ubigeo_ciudad As String
    Public Property codigo_ubigeo_Departamento As String
    Public Property Codigo_ubigeo_distrito As String
    Public Property Codigo_ubigeo_pais As String
    Public Property Contacto As String
    Public Property Contactos As List(Of Persona_BE.ContactoBE)
    Public Property CuentasBancos As List(Of Persona_BE.CuentaBancoBE)
    ''' <summary>
    ''' Cumpleanio, Cumpleanio_dia and Cumpleanio_mes are Strings independent of fecha_nac; none is
    ''' derived from the others.
    ''' </summary>
    Public Property Cumpleanio As String
    Public Property Cumpleanio_dia As String
    Public Property Cumpleanio_mes As String
    Public Property Direccion As String
    Public Property Direccion_entrega As String
    Public Property EMail1 As String
    Public Property EMail2 As String
    ''' <summary>
    ''' fecha_nac is Nullable(Of Date), so it can be Nothing, unlike Date properties elsewhere that
    ''' fall back to Date.MinValue; flag_fecha_nac is a separate String, and nothing keeps it in
    ''' step with HasValue.
    ''' </summary>
    Public Property fecha_nac As Nullable(Of Date)
    Public Property Flag_Cliente_Proveedor As String
    Public Property Flag_Enviado As String
    Public Property Flag_Extranjero As String
    Public Property flag_fecha_nac As String
    Public Property Flag_frecuencia As String
    Public Property flag_mailing As String
    Public Property Flag_Multiple As String
    Public Property Flag_PNatural As String
    Public Property IDAGENCIA As Integer
    ''' <summary>
    ''' idarea, idmodulo and idzona are Strings although other Id properties are Integers, so
    ''' comparing them with Integer ids needs conversion.
    ''' </summary>
    Public Property idarea As String
    Public Property IdAuditoria As Integer
    Public Property Idcalificacion As Integer
    Public Property idmodulo As String
    ''' <summary>
    ''' An unset IdPersona reads 0, which this class can't tell apart from an explicit 0.
    ''' </summary>
    Public Property IdPersona As Integer
    Public Property Idsucursal As Integer
    Public Property idzona As String
    Public Property Legales As List(Of Persona_BE.LegalBE)
    Public Property Locales As List(Of Persona_BE.LocalesBE)
    Public Property Minicodigo As String
    Public Property Movil As String
    Public Property Nombre_Comercial As String
    Public Property Nombres As String
    Public Property Numero_Identidad As String
    Public Property observacion As String
    Public Property Pagina_WEB As String
    Public Property Persona As String
    Public Property PersonasRs As List(Of RsBE)
    Public Property Proveedores As List(Of Persona_BE.ProveedorBE)
    Public Property Referencia As String
    Public Property Sexo As String
    Public Property Telefono As String
    Public Property Telefono2 As String
    Public Property Tipo_Identidad As String
    Public Property Ubigeo As String

    ''' <summary>
    ''' Fecha_Inscripcion is a non-nullable Date that reads Date.MinValue when unset.
    ''' </summary>
    Public Class AfiliadoBE

        Public Property Contacto As String
        Public Property Fecha_Inscripcion As Date
        Public Property Obs As String
    End Class

    ''' <summary>
    ''' Carries its own Idpersona; nothing here ties it to the owning Persona_BE.IdPersona, so the
    ''' two can differ.
    ''' </summary>
    Public Class ClienteCanalVenta

        Public Property flag_requiere_ubigeo As String
        Public Property Idcanal As Integer
        Public Property Idlista As Integer
        Public Property Idpersona As Integer
        Public Property Idprecio As Integer
    End Class

    Public Class clienteVendedoresBE

        Public Property IdVendedor As Integer
    End Class

    ''' <summary>
    ''' Secuencia is a plain Integer; nothing here keeps it unique or contiguous across the
    ''' Contactos list.
    ''' </summary>
    Public Class ContactoBE

        Public Property Cargo As String
        Public Property Celular As String
        Public Property Ciudad As String
        Public Property Codigo_Estado As String
        Public Property Contacto As String
        Public Property Direccion As String
        Public Property Email1 As String
        Public Property Email2 As String
        Public Property Flag_Compras As String
        Public Property Nextel As String
        Public Property Secuencia As Integer
        Public Property Telefono As String
        Public Property Telefono2 As String
    End Class

    ''' <summary>
    ''' Numero_Cuenta and cci are Strings, so leading zeros in their values are kept.
    ''' </summary>
    Public Class CuentaBancoBE

        Public Property cci As String
        Public Property Codigo_Banco As String
        Public Property Codigo_Estado As String
        Public Property Codigo_Moneda As String
        Public Property flag_compras As String
        Public Property flag_cts As String
        Public Property Flag_Detraccion As String
        Public Property flag_proveedores As String
        Public Property Numero_Cuenta As String
        Public Property Secuencia As Integer
        Public Property Tipo_Cuenta As String
    End Class

    Public Class LegalBE

        Public Property Codigo_Ubigeo As String
        Public Property Direccion As String
        Public Property Movil As String
        Public Property Nextel As String
        Public Property Numero_Identidad As String
        Public Property Representante_Legal As String
        Public Property Telefono As String
        Public Property Tipo_Identidad As String
    End Class

    Public Class LocalesBE

        Public Property DIRECCION As String
        Public Property IDAGENCIA As Integer
        Public Property IDZONA As Integer
        Public Property UBIGEO As String
    End Class

    ''' <summary>
    ''' Here IdPersona is a String, unlike the Integer Persona_BE.IdPersona, so matching the two
    ''' needs conversion.
    ''' </summary>
    Public Class personas_horarios

        Public Property Codigo_Horario As String
        Public Property DNI As String
        Public Property IdAuditoria As Integer
        Public Property IdPersona As String
    End Class

    Public Class ProveedorBE

        Public Property Direccion_Entrega As String
        Public Property Flag_Agente_Retencion As String
        Public Property Flag_Buen_Contribuyente As String
        Public Property Flag_Taller As String
    End Class

    ''' <summary>
    ''' Json holds raw text with no parsing here; IdPersona and IdLead are Strings while IdCampania
    ''' is an Integer.
    ''' </summary>
    Public Class RsBE

        Public Property Apellido_Materno As String
        Public Property Apellido_Paterno As String
        Public Property EMail1 As String
        Public Property Flag_Alta As String
        Public Property IdCampania As Integer
        Public Property IdLead As String
        Public Property IdPersona As String
        Public Property Json As String
        Public Property Nombres As String
        Public Property Numero_Identidad As String
        Public Property Referencia As String
        Public Property Telefono As String
    End Class

    ''' <summary>
    ''' FechaEgreso is a non-nullable Date, so it reads Date.MinValue when unset; Flag_Egreso is a
    ''' separate String, and nothing here keeps the two consistent.
    ''' </summary>
    Public Class TrabajadorBE

        Public Property Codigo_Marca As String
        Public Property CodigoEstado As String
        Public Property Division As String
        Public Property FechaEgreso As Date
        Public Property FechaIngreso As Date
        Public Property Flag_Egreso As String
        Public Property Genero As String
        Public Property Gerencia As String
        Public Property IdArea As Integer
        Public Property IdAuditoria As Integer
        Public Property IdCargo As Integer
        Public Property IdEmpresa As Integer
        Public Property IdModalidad As Integer
        Public Property IdPersona As Integer
        Public Property IdSede As Integer
        ''' <summary>
        ''' Locales and Marcas are Nothing until assigned; they hold LocalBE and MarcaBE wrappers,
        ''' each around a single Integer id.
        ''' </summary>
        Public Property Locales As List(Of Persona_BE.TrabajadorBE.LocalBE)
        Public Property MaquinaCreacion As String
        Public Property Marcas As List(Of Persona_BE.TrabajadorBE.MarcaBE)
        Public Property SaludoBienvenida As String
        Public Property SaludoDespedida As String
        Public Property Secuencia As Integer
        Public Property Sucursal As Integer
        Public Property UsuarioCreacion As String

        Public Class LocalBE

            Public Property IdLocal As Integer
        End Class

        Public Class MarcaBE

            Public Property IdMarca As Integer
        End Class
    End Class
End Class
