Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports TelviZo.BusinessEntities.Definiciones

Partial Public Class Persona_DAO

    Public Shared Function Nuevo(ByVal BE As Persona_BE, ByVal Tipo_Persona As Integer) As Integer
        Dim strSQLString As String
        Dim db As New SqlDatabase(General.Conexion())
        Dim sSQL_Locales As String, sSQL_Contactos As String, sSQL_CuentasBancos As String, sSQL_Legal As String, sSQL_Proveedores As String, SQL_Afiliado As String, sSQL_clienteVendedores As String, sSQL_delClienteCanal As String, sSQL_ClienteCanal As String
        Dim Proveedor As New Persona_BE.ProveedorBE()
        Dim afiliado As New Persona_BE.AfiliadoBE()
        Dim Legal As New Persona_BE.LegalBE()
        Dim VendedorCliente As New Persona_BE.clienteVendedoresBE()
        Dim contactos As New Persona_BE.ContactoBE()
        Dim cuentasbanco As New Persona_BE.CuentaBancoBE()
        Dim cliente_canalventa As New Persona_BE.ClienteCanalVenta()
        Dim idpersona As Integer = 0
        Dim pNuevo As New List(Of Object), pProveedores As New List(Of Object), pLocales As New List(Of Object), pAfiliado As New List(Of Object)
        Dim pLegal As New List(Of Object), pContactos As New List(Of Object), pCuentasBancos As New List(Of Object)
        Dim cont_contacto As Integer = 0
        Dim nContadorCuentasBancos As Integer = 0
        Dim dbCommand As DbCommand, dbCommandLocales As DbCommand, dbCommandLegal As DbCommand, dbCommandProveedores As DbCommand
        Dim dbCommandAfiliados As DbCommand, dbCommandClienteVendedores As DbCommand, dbCommandcontactos As DbCommand, dbCommandCuentasBanco As DbCommand, dbCommandCanalVenta As DbCommand

        Try
            Using dbConnection As DbConnection = db.CreateConnection()
                dbConnection.Open()
                Dim trans As DbTransaction = dbConnection.BeginTransaction

                Try
                    strSQLString = "SELECT TOP 1 idpersona FROM m_personas WITH (UPDLOCK, HOLDLOCK) ORDER BY idpersona DESC"
                    dbCommand = db.GetSqlStringCommand(strSQLString)
                    dbCommand.CommandTimeout = 100000000
                    Using dr As DbDataReader = db.ExecuteReader(dbCommand, trans)
                        If dr.HasRows Then
                            While dr.Read()
                                idpersona = dr.Item("idpersona") + 1
                            End While
                        Else
                            idpersona = 1 'primera inserción
                        End If
                        dr.Close()
                    End Using
                    strSQLString = ""
                    dbCommand.Dispose()
                    If BE.fecha_nac IsNot Nothing Then
                        BE.fecha_nac = Nothing
                    End If
                    strSQLString = "INSERT INTO m_personas (idpersona,persona,abreviado,apellido_paterno,apellido_materno,nombres,flag_pnatural,tipo_identidad,numero_identidad,direccion,telefono,telefono2,movil,contacto,flag_extranjero,codigo_pais,referencia,pagina_web,email1,email2,flag_multiple,flag_enviado,codigo_estado,nombre_comercial,codigo_forpag,direccion_entrega,minicodigo,ubigeo,cumpleanio,idcalificacion,flag_frecuencia,centro_costo,observacion ,idzona ,idarea ,idmodulo ,flag_mailing, idsucursal_referencia, usuario_creacion, maquina_creacion, fecha_creacion,IDAGENCIA" + _
                            ", sexo, fecha_nacimiento, flag_fecha_nac " + _
                    " ) VALUES (" & idpersona & "," & ParametroSQL(pNuevo, BE.Persona.ToUpper()) & "," & _
                    ParametroSQL(pNuevo, BE.Abreviado) & "," & ParametroSQL(pNuevo, BE.Apellido_Paterno.ToUpper()) & "," & _
                    ParametroSQL(pNuevo, BE.Apellido_Materno.ToUpper()) & "," & ParametroSQL(pNuevo, BE.Nombres.ToUpper()) & "," & _
                    ParametroSQL(pNuevo, BE.Flag_PNatural) & "," & ParametroSQL(pNuevo, BE.Tipo_Identidad) & "," & _
                    ParametroSQL(pNuevo, BE.Numero_Identidad) & "," & ParametroSQL(pNuevo, BE.Direccion) & "," & _
                    ParametroSQL(pNuevo, BE.Telefono) & "," & ParametroSQL(pNuevo, BE.Telefono2) & "," & _
                    ParametroSQL(pNuevo, BE.Movil) & "," & ParametroSQL(pNuevo, BE.Contacto) & "," & _
                    ParametroSQL(pNuevo, BE.Flag_Extranjero) & ",'" & BE.Codigo_Pais & "'," & _
                    ParametroSQL(pNuevo, BE.Referencia) & "," & ParametroSQL(pNuevo, BE.Pagina_WEB) & "," & _
                    ParametroSQL(pNuevo, BE.EMail1) & "," & ParametroSQL(pNuevo, BE.EMail2) & "," & _
                    ParametroSQL(pNuevo, BE.Flag_Multiple) & "," & ParametroSQL(pNuevo, BE.Flag_Enviado) & "," & _
                    ParametroSQL(pNuevo, BE.Codigo_Estado) & "," & _
                    ParametroSQL(pNuevo, BE.Nombre_Comercial) & "," & _
                    ParametroSQL(pNuevo, BE.Codigo_forpag) & "," & _
                    ParametroSQL(pNuevo, BE.Direccion_entrega.ToUpper()) & "," & _
                    ParametroSQL(pNuevo, BE.Minicodigo) & "," & _
                    "(select CODIGO_UBIGEO from M_UBICACION_GEOGRAFICA where CODIGO_UBIGEO_REAL=" & ParametroSQL(pNuevo, IIf(BE.Ubigeo = "", DBNull.Value, BE.Ubigeo)) & "),"
                    strSQLString = strSQLString & ParametroSQL(pNuevo, IIf(BE.Cumpleanio = "", DBNull.Value, BE.Cumpleanio)) & ","
                    strSQLString = strSQLString & IIf(BE.Idcalificacion = 0, "NULL", "'" & BE.Idcalificacion & "'") & ","
                    strSQLString = strSQLString & ParametroSQL(pNuevo, BE.Flag_frecuencia) & "," & ParametroSQL(pNuevo, BE.centro_costo) & "," & ParametroSQL(pNuevo, BE.observacion) & ", "
                    strSQLString = strSQLString & ParametroSQL(pNuevo, IIf(BE.idzona = "0", DBNull.Value, BE.idzona)) & ","
                    strSQLString = strSQLString & ParametroSQL(pNuevo, IIf(BE.idarea = "0", DBNull.Value, BE.idarea)) & ","
                    strSQLString = strSQLString & ParametroSQL(pNuevo, IIf(BE.idmodulo = "0", DBNull.Value, BE.idmodulo)) & "," & ParametroSQL(pNuevo, BE.flag_mailing) & ", " & System.Configuration.ConfigurationManager.AppSettings("idsucursal") & ",'" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Maquina() & "',getdate(), " & BE.IDAGENCIA & "," & ParametroSQL(pNuevo, BE.Sexo) & ",NULL," & ParametroSQL(pNuevo, IIf(BE.flag_fecha_nac = Nothing, "N", BE.flag_fecha_nac)) & " ); " & _
                    "INSERT INTO m_personas_tipo (" & _
                    "idpersona,tipo_persona) " & _
                    "VALUES ('" & idpersona & "','" & Tipo_Persona & "'); "

                    If Tipo_Persona = 1 Then
                        strSQLString = strSQLString & ";insert into m_personas_clientes(idpersona) values('" & idpersona & "')"
                    End If
                    dbCommand = CrearComandoSQL(db, strSQLString, pNuevo)
                    dbCommand.CommandTimeout = 100000000

                    If db.ExecuteNonQuery(dbCommand, trans) >= 2 Then
                        sSQL_Proveedores = ""
                        SQL_Afiliado = ""
                        sSQL_Legal = ""
                        sSQL_Contactos = ""
                        sSQL_CuentasBancos = ""
                        sSQL_clienteVendedores = ""
                        sSQL_delClienteCanal = ""

                        If Not IsNothing(BE.Proveedores) Then
                            For Each Proveedor In BE.Proveedores
                                pProveedores.Clear()
                                sSQL_Proveedores = "INSERT INTO m_personas_proveedores " & _
                                    "(idpersona,direccion_entrega,flag_agente_retencion,flag_buen_contribuyente,flag_taller) " & _
                                    "VALUES ('" & idpersona & "'," & _
                                    ParametroSQL(pProveedores, Proveedor.Direccion_Entrega) & "," & _
                                    ParametroSQL(pProveedores, Proveedor.Flag_Agente_Retencion) & "," & _
                                    ParametroSQL(pProveedores, Proveedor.Flag_Buen_Contribuyente) & "," & _
                                    ParametroSQL(pProveedores, Proveedor.Flag_Taller) & "); "
                            Next
                        End If
                        If Not IsNothing(BE.Locales) Then
                            For Each Locales As Persona_BE.LocalesBE In BE.Locales
                                sSQL_Locales = sSQL_Locales & "INSERT INTO M_PERSONAS_LOCALES (idpersona,idagencia,idzona,ubigeo,DIRECCION)" & _
                                " VALUES ('" & idpersona & "','" & _
                                Locales.IDAGENCIA & "','" & _
                                Locales.IDZONA & "'," & _
                                ParametroSQL(pLocales, Locales.UBIGEO) & "," & _
                                ParametroSQL(pLocales, Locales.DIRECCION) & "); "
                            Next
                        End If

                        If Not IsNothing(BE.Afiliados) Then
                            For Each afiliado In BE.Afiliados
                                pAfiliado.Clear()
                                SQL_Afiliado = "INSERT INTO m_personas_afiliados " & _
                                    "(idpersona,contacto,fecha_inscripcion,obs) " & _
                                    "VALUES (" & idpersona & "," & _
                                    ParametroSQL(pAfiliado, afiliado.Contacto) & ",'" & _
                                    TelviZo.BusinessEntities.Definiciones.MiFecha(afiliado.Fecha_Inscripcion) & "'," & _
                                    ParametroSQL(pAfiliado, afiliado.Obs) & ")"
                            Next
                        End If

                        If Not IsNothing(BE.Legales) Then
                            For Each Legal In BE.Legales
                                pLegal.Clear()
                                sSQL_Legal = "INSERT INTO m_personas_legal " & _
                                    "(idpersona,representante_legal,tipo_identidad,numero_identidad,telefono,movil,nextel,codigo_ubigeo,direccion) " & _
                                    "VALUES ('" & idpersona & "'," & _
                                    ParametroSQL(pLegal, Legal.Representante_Legal) & "," & _
                                    ParametroSQL(pLegal, Legal.Tipo_Identidad) & "," & _
                                    ParametroSQL(pLegal, Legal.Numero_Identidad) & "," & _
                                    ParametroSQL(pLegal, Legal.Telefono) & "," & _
                                    ParametroSQL(pLegal, Legal.Movil) & "," & _
                                    ParametroSQL(pLegal, Legal.Nextel) & "," & _
                                    ParametroSQL(pLegal, Legal.Codigo_Ubigeo) & "," & _
                                    ParametroSQL(pLegal, Legal.Direccion) & ")"
                            Next
                        End If
                        If Not IsNothing(BE.ClienteVendedores) Then
                            For Each VendedorCliente In BE.ClienteVendedores
                                sSQL_clienteVendedores = "INSERT INTO m_personas_clientes_vendedores " & _
                                    "(idpersona,idvendedor) " & _
                                    "VALUES (" & idpersona & "," & VendedorCliente.IdVendedor & ");"
                            Next
                            If (Tipo_Persona <> 1) Then
                                sSQL_clienteVendedores = "insert into m_personas_clientes (idpersona) values(" & idpersona & ");" & sSQL_clienteVendedores
                            End If
                        End If

                        If Not IsNothing(BE.Contactos) Then
                            For Each contactos In BE.Contactos
                                cont_contacto += 1
                                sSQL_Contactos = sSQL_Contactos & "INSERT INTO m_personas_contacto (" & _
                                    "idpersona,secuencia," & _
                                    "contacto,email1," & _
                                    "email2,codigo_estado," & _
                                    "telefono,celular," & _
                                    "telefono2,direccion," & _
                                    "cargo,nextel,ciudad,flag_compras) " & _
                                    "VALUES (" & idpersona & ",'" & contactos.Secuencia & "'," & _
                                    ParametroSQL(pContactos, contactos.Contacto) & "," & ParametroSQL(pContactos, contactos.Email1) & "," & _
                                    ParametroSQL(pContactos, contactos.Email2) & ",'01'," & _
                                    ParametroSQL(pContactos, contactos.Telefono) & "," & ParametroSQL(pContactos, contactos.Celular) & "," & _
                                    ParametroSQL(pContactos, contactos.Telefono2) & "," & ParametroSQL(pContactos, contactos.Direccion) & "," & _
                                    ParametroSQL(pContactos, contactos.Cargo) & "," & ParametroSQL(pContactos, contactos.Nextel) & "," & ParametroSQL(pContactos, contactos.Ciudad) & "," & ParametroSQL(pContactos, IIf(contactos.Flag_Compras = Nothing, "N", contactos.Flag_Compras)) & "); "
                            Next
                        End If
                        If Not IsNothing(BE.CuentasBancos) Then
                            For Each cuentasbanco In BE.CuentasBancos
                                nContadorCuentasBancos += 1

                                sSQL_CuentasBancos = sSQL_CuentasBancos & "INSERT INTO m_personas_cuenta_banco (" & _
                                   "idpersona,secuencia," & _
                                   "codigo_banco,codigo_moneda," & _
                                   "numero_cuenta,codigo_estado," & _
                                   "flag_detraccion,tipo_cuenta,flag_compras) " & _
                                   "VALUES (" & idpersona & ",'" & _
                                   cuentasbanco.Secuencia & "'," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.Codigo_Banco) & "," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.Codigo_Moneda) & "," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.Numero_Cuenta) & "," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.Codigo_Estado) & "," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.Flag_Detraccion) & "," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.Tipo_Cuenta) & "," & _
                                   ParametroSQL(pCuentasBancos, cuentasbanco.flag_compras) & "); " 'agregando el flag_compras
                            Next
                        End If

                        If Not IsNothing(BE.CanalVenta) Then
                            For Each cliente_canalventa In BE.CanalVenta
                                If (cliente_canalventa.Idcanal <> 0) Then
                                    sSQL_delClienteCanal = "delete from m_personas_clientes_canal_venta where idpersona=" & idpersona
                                    dbCommandCanalVenta = db.GetSqlStringCommand(sSQL_delClienteCanal)
                                    dbCommandCanalVenta.CommandTimeout = 100000000
                                    db.ExecuteNonQuery(dbCommandCanalVenta, trans)
                                    sSQL_delClienteCanal = ""
                                    dbCommandCanalVenta.Dispose()
                                    sSQL_ClienteCanal = sSQL_ClienteCanal & "insert into m_personas_clientes_canal_venta (idpersona,idcanal,idlista,idprecio,flag_requiere_ubigeo ) values(" & idpersona & "," & cliente_canalventa.Idcanal & "," & IIf(cliente_canalventa.Idlista = 0, "NULL", cliente_canalventa.Idlista) & "," & IIf(cliente_canalventa.Idprecio = 0, "NULL", cliente_canalventa.Idprecio) & ",'" & cliente_canalventa.flag_requiere_ubigeo & "'); "
                                End If
                            Next
                        End If
                        If sSQL_ClienteCanal <> "" Then
                            dbCommandCanalVenta = db.GetSqlStringCommand(sSQL_ClienteCanal)
                            dbCommandCanalVenta.CommandTimeout = 100000000
                            db.ExecuteNonQuery(dbCommandCanalVenta, trans)
                        End If
                        Dim detallecod As Integer = 1
                        If sSQL_Proveedores <> "" Then
                            dbCommandProveedores = CrearComandoSQL(db, sSQL_Proveedores, pProveedores)
                            dbCommandProveedores.CommandTimeout = 100000000
                            detallecod = db.ExecuteNonQuery(dbCommandProveedores, trans)
                        End If

                        If detallecod = 1 Then
                            If sSQL_Locales <> "" Then
                                dbCommandLocales = CrearComandoSQL(db, sSQL_Locales, pLocales)
                                dbCommandLocales.CommandTimeout = 100000000
                                db.ExecuteNonQuery(dbCommandLocales, trans)
                            End If

                            Dim detallecodAfiliado As Integer = 1
                            If SQL_Afiliado <> "" Then
                                dbCommandAfiliados = CrearComandoSQL(db, SQL_Afiliado, pAfiliado)
                                dbCommandAfiliados.CommandTimeout = 100000000
                                detallecodAfiliado = db.ExecuteNonQuery(dbCommandAfiliados, trans)
                            End If

                            If detallecodAfiliado = 1 Then

                                Dim detallecodLegal As Integer = 1
                                If sSQL_Legal <> "" Then
                                    dbCommandLegal = CrearComandoSQL(db, sSQL_Legal, pLegal)
                                    dbCommandLegal.CommandTimeout = 100000000
                                    detallecodLegal = db.ExecuteNonQuery(dbCommandLegal, trans)
                                End If

                                If detallecodLegal = 1 Then
                                    Dim detallecodVendedor As Integer = 0
                                    If sSQL_clienteVendedores <> "" Then
                                        dbCommandClienteVendedores = db.GetSqlStringCommand(sSQL_clienteVendedores)
                                        dbCommandClienteVendedores.CommandTimeout = 100000000
                                        db.ExecuteNonQuery(dbCommandClienteVendedores, trans)
                                    End If
                                    If sSQL_Contactos <> "" Then
                                        dbCommandcontactos = CrearComandoSQL(db, sSQL_Contactos, pContactos)
                                        dbCommandcontactos.CommandTimeout = 100000000
                                        detallecodVendedor = db.ExecuteNonQuery(dbCommandcontactos, trans)
                                    End If

                                    If detallecodVendedor = cont_contacto Then
                                        Dim detallecodCuentasBanco As Integer = 0
                                        If sSQL_CuentasBancos <> "" Then
                                            dbCommandCuentasBanco = CrearComandoSQL(db, sSQL_CuentasBancos, pCuentasBancos)
                                            dbCommandCuentasBanco.CommandTimeout = 100000000
                                            detallecodCuentasBanco = db.ExecuteNonQuery(dbCommandCuentasBanco, trans)
                                        End If
                                        If detallecodCuentasBanco = nContadorCuentasBancos Then
                                            trans.Commit()
                                            Return idpersona
                                        End If
                                    End If
                                End If

                            End If

                        End If
                    End If
                    trans.Rollback()
                    Return 0

                Catch ex As Exception
                    trans.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
