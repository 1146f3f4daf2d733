' Saves an edited person record and its dependent lists to SQL Server inside one transaction,
' using parameterized text commands. ParametroSQL collects each value into a per-statement list
' and returns its placeholder name, and CrearComandoSQL turns that list into a command whose
' parameters match the placeholders by position. Actualiza updates the main row first, then runs
' each list's DELETE immediately and keeps its INSERT text for later. It then runs the kept
' statements in a fixed chain, compares row counts, and either commits and returns True or rolls
' back and returns False. Errors roll back and are raised again as a plain Exception.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Public Class Persona_DAO

    Private Shared Function ParametroSQL(ByVal lista As List(Of Object), ByVal valor As Object) As String
        If valor Is Nothing Then valor = ""
        lista.Add(valor)
        Return "@p" & (lista.Count - 1).ToString()
    End Function

    Private Shared Function CrearComandoSQL(ByVal oDataBase As Database, ByVal sql As String, ByVal lista As List(Of Object)) As DbCommand
        Dim oComando As DbCommand = oDataBase.GetSqlStringCommand(sql)
        For i As Integer = 0 To lista.Count - 1
            If lista(i) Is DBNull.Value Then
                oDataBase.AddInParameter(oComando, "@p" & i.ToString(), DbType.String, DBNull.Value)
            Else
                oDataBase.AddInParameter(oComando, "@p" & i.ToString(), DbType.String, CStr(lista(i)))
            End If
        Next
        Return oComando
    End Function

    ''' <summary>
    ''' Returns True only after a commit. It returns False after a rollback when the main UPDATE
    ''' does not touch exactly one row, the type row cannot be inserted, or a batch's row count does
    ''' not match what was expected. Any exception rolls back and is raised again.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Persona_BE, ByVal Tipo_Persona As Integer) As Boolean
        ' The connection string comes from General.Conexion(); the command, connection and
        ' transaction below all use this database object.
        Dim oDataBase = New SqlDatabase(TelviZo.BusinessEntities.General.Conexion())
        Dim sQuery As String
        Dim oDbCommand As DbCommand, it As IEnumerator
        Dim dbConnection As DbConnection
        Dim dbTransaction As DbTransaction
        ' Each of these strings first holds a list's DELETE and is then reused for that list's
        ' INSERT text; an empty string later means nothing is left to run for that list.
        Dim sSQL_Delete_Afil As String = ""
        Dim sSQL_Delete_Lega As String = ""
        Dim sSQL_Delete_LocaPersona As String = ""
        Dim sSQL_Delete_Conta As String = ""
        Dim sSQL_Delete_Cuen_Bco As String = ""
        Dim sSQL_Delete_Canal_Venta As String = ""
        Dim sSQL_Delete_Cliente As String = ""
        Dim sSQL_Delete_Proveedores As String = ""
        Dim sSQL_Update_Clientes_Vendedores As String = ""

        ' Each statement has its own parameter list because placeholders are numbered by position
        ' within one list; sharing a list between two commands would shift the numbers and bind
        ' the wrong values.
        Dim pActualiza As New List(Of Object)
        Dim pTipo As New List(Of Object)
        Dim pAfil As New List(Of Object)
        Dim pLega As New List(Of Object)
        Dim pLocaPersona As New List(Of Object)
        Dim pConta As New List(Of Object)
        Dim pCuenBco As New List(Of Object)
        Dim pCanalVenta As New List(Of Object)
        Dim pCliente As New List(Of Object)
        Dim pProveedores As New List(Of Object)
        Dim pClientesVendedores As New List(Of Object)

        Dim oAfiliadoBE As Persona_BE.AfiliadoBE = New Persona_BE.AfiliadoBE()
        Dim oLocalesBE As Persona_BE.LocalesBE
        Dim oLegalBE As Persona_BE.LegalBE = New Persona_BE.LegalBE()
        Dim oProveedoresBE As Persona_BE.ProveedorBE = New Persona_BE.ProveedorBE()
        Dim oClienteVendedoresBE As Persona_BE.clienteVendedoresBE = New Persona_BE.clienteVendedoresBE()
        Dim oContactoBE As Persona_BE.ContactoBE = New Persona_BE.ContactoBE()
        Dim oCuentaBancoBE As Persona_BE.CuentaBancoBE = New Persona_BE.CuentaBancoBE()
        ' These count the INSERTs added to the contact and bank-account batches, so the rows each
        ' batch reports can be checked against them before committing.
        Dim contador_contacto As Integer = 0
        Dim contador_cuenta_banco As Integer = 0
        Try
            ' The connection is disposed in the Finally below, so it is closed even after the
            ' early Return False statements inside the inner Try.
            dbConnection = oDataBase.CreateConnection()
            Try
                dbConnection.Open()
                dbTransaction = dbConnection.BeginTransaction()
                Try

                    ' Builds the UPDATE with 37 placeholders, @p0 through @p36, and the last one,
                    ' @p36, is the IdPersona in the WHERE clause. Zero or empty codes become
                    ' DBNull so the column is set to NULL; for example Codigo_Pais = 0 stores
                    ' NULL, and an idzona of "0" or "" stores NULL. Direccion_entrega must not be
                    ' Nothing because ToUpper is called on it. The ubigeo subquery looks up the
                    ' internal code from the real one; when nothing matches, or Ubigeo is empty,
                    ' the column ends up NULL. fecha_actualiza uses the server clock, and a
                    ' missing "usuario_id" setting is saved as an empty string.
                    sQuery = "UPDATE m_personas SET persona=" & ParametroSQL(pActualiza, BE.Persona) & "," & _
                                                "apellido_paterno=" & ParametroSQL(pActualiza, BE.Apellido_Paterno) & "," & _
                                                "apellido_materno=" & ParametroSQL(pActualiza, BE.Apellido_Materno) & "," & _
                                                "nombres=" & ParametroSQL(pActualiza, BE.Nombres) & "," & _
                                                "flag_pnatural=" & ParametroSQL(pActualiza, BE.Flag_PNatural) & "," & _
                                                "tipo_identidad=" & ParametroSQL(pActualiza, BE.Tipo_Identidad) & "," & _
                                                "numero_identidad=" & ParametroSQL(pActualiza, BE.Numero_Identidad) & "," & _
                                                "direccion=" & ParametroSQL(pActualiza, BE.Direccion) & "," & _
                                                "telefono=" & ParametroSQL(pActualiza, BE.Telefono) & "," & _
                                                "movil=" & ParametroSQL(pActualiza, BE.Movil) & "," & _
                                                "contacto=" & ParametroSQL(pActualiza, BE.Contacto) & "," & _
                                                "flag_extranjero=" & ParametroSQL(pActualiza, BE.Flag_Extranjero) & "," & _
                                                "codigo_pais=" & ParametroSQL(pActualiza, IIf(BE.Codigo_Pais = 0, DBNull.Value, BE.Codigo_Pais)) & "," & _
                                                "referencia=" & ParametroSQL(pActualiza, BE.Referencia) & "," &
                                                "email1=" & ParametroSQL(pActualiza, BE.EMail1) & "," &
                                                "flag_multiple=" & ParametroSQL(pActualiza, BE.Flag_Multiple) & "," &
                                                "codigo_estado=" & ParametroSQL(pActualiza, BE.Codigo_Estado) & "," &
                                                "nombre_comercial=" & ParametroSQL(pActualiza, BE.Nombre_Comercial) & ", " &
                                                "codigo_forpag=" & ParametroSQL(pActualiza, BE.Codigo_forpag) & ", " &
                                                "direccion_entrega=" & ParametroSQL(pActualiza, BE.Direccion_entrega.ToUpper()) & ", " &
                                                "minicodigo=" & ParametroSQL(pActualiza, BE.Minicodigo) & ", " &
                                                "ubigeo= (select CODIGO_UBIGEO from M_UBICACION_GEOGRAFICA where CODIGO_UBIGEO_REAL=" & ParametroSQL(pActualiza, IIf(BE.Ubigeo = "", DBNull.Value, BE.Ubigeo)) & ") , " &
                                                "cumpleanio=" & ParametroSQL(pActualiza, BE.Cumpleanio) & ", " &
                                                "idcalificacion=" & ParametroSQL(pActualiza, IIf(BE.Idcalificacion = 0, DBNull.Value, BE.Idcalificacion)) & ", " &
                                                "flag_frecuencia=" & ParametroSQL(pActualiza, BE.Flag_frecuencia) & ", " &
                                                "centro_costo=" & ParametroSQL(pActualiza, BE.centro_costo) & ", " &
                                                "observacion=" & ParametroSQL(pActualiza, BE.observacion) & ", " &
                                                "idzona=" & ParametroSQL(pActualiza, IIf(BE.idzona = "0" Or BE.idzona = "", DBNull.Value, BE.idzona)) & ", " &
                                                "idarea=" & ParametroSQL(pActualiza, IIf(BE.idarea = "0" Or BE.idarea = "", DBNull.Value, BE.idarea)) & ", " &
                                                "idmodulo=" & ParametroSQL(pActualiza, IIf(BE.idmodulo = "0" Or BE.idmodulo = "", DBNull.Value, BE.idmodulo)) & ", " &
                                                "flag_mailing=" & ParametroSQL(pActualiza, BE.flag_mailing) & " " &
                                                ",usuario_actualiza = " & ParametroSQL(pActualiza, System.Configuration.ConfigurationManager.AppSettings("usuario_id")) & " " &
                                                ",maquina_actualiza = " & ParametroSQL(pActualiza, TelviZo.BusinessEntities.Definiciones.Maquina()) & " " &
                                                ",fecha_actualiza = getdate() " &
                                                ",IDAGENCIA = " & ParametroSQL(pActualiza, BE.IDAGENCIA) & " " &
                                                ",sexo = " & ParametroSQL(pActualiza, BE.Sexo) & " " &
                                                ",flag_fecha_nac=" & ParametroSQL(pActualiza, BE.flag_fecha_nac) & " " &
                                           "WHERE idpersona=" & ParametroSQL(pActualiza, BE.IdPersona)

                    oDbCommand = CrearComandoSQL(oDataBase, sQuery, pActualiza)
                    oDbCommand.CommandTimeout = 100000000
                    ' Everything after this depends on the UPDATE affecting exactly one row. For
                    ' example, an IdPersona that does not exist gives 0 rows, skips the whole
                    ' block, and reaches the rollback that returns False.
                    If oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction) = 1 Then
                        ' When Contar_Registro returns 0 for this person and type, a row linking
                        ' the person to Tipo_Persona is inserted. Its own parameter list makes the
                        ' placeholders @p0 and @p1.
                        If Contar_Registro(BE.IdPersona, Tipo_Persona) = 0 Then
                            sQuery = ""
                            ' The UPDATE command is disposed here before the variable is pointed
                            ' at the new INSERT command.
                            oDbCommand.Dispose()
                            sQuery = "INSERT INTO m_personas_tipo (idpersona,tipo_persona) VALUES (" & ParametroSQL(pTipo, BE.IdPersona) & "," & ParametroSQL(pTipo, Tipo_Persona) & ")"
                            oDbCommand = CrearComandoSQL(oDataBase, sQuery, pTipo)
                            oDbCommand.CommandTimeout = 100000000
                            If oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction) <> 1 Then
                                ' The Return inside the Try still runs the outer Finally, so the
                                ' connection is disposed on this path too.
                                dbTransaction.Rollback() : Return False
                            End If
                        End If

                        ' The dependent lists use a replace pattern. The existing rows are deleted
                        ' right away in the transaction, and the new INSERT text is kept and run
                        ' in the chain further down. A list that is Nothing leaves its table
                        ' untouched, while an empty collection still deletes the rows and inserts
                        ' none.
                        If Not IsNothing(BE.Proveedores) Then
                            sSQL_Delete_Proveedores = "DELETE FROM m_personas_proveedores WHERE idpersona=" & ParametroSQL(pProveedores, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Proveedores, pProveedores) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Proveedores = "" : pProveedores.Clear() : oDbCommand.Dispose()

                            ' Each pass clears the parameter list and assigns the statement again
                            ' instead of appending to it.
                            it = BE.Proveedores.GetEnumerator
                            Do While (it.MoveNext())
                                oProveedoresBE = CType(it.Current, Persona_BE.ProveedorBE)
                                pProveedores.Clear()
                                sSQL_Delete_Proveedores = _
                                    "INSERT INTO m_personas_proveedores " & _
                                    "(idpersona,direccion_entrega,flag_agente_retencion,flag_buen_contribuyente,flag_taller) " & _
                                    "VALUES " & _
                                    "(" & ParametroSQL(pProveedores, BE.IdPersona) & "," & ParametroSQL(pProveedores, oProveedoresBE.Direccion_Entrega) & "," & ParametroSQL(pProveedores, oProveedoresBE.Flag_Agente_Retencion) & "," & _
                                    ParametroSQL(pProveedores, oProveedoresBE.Flag_Buen_Contribuyente) & "," & _
                                    ParametroSQL(pProveedores, oProveedoresBE.Flag_Taller) & _
                                    "); "
                            Loop
                        End If

                        ' Store locations are deleted now, and their INSERTs are added together
                        ' into one batch. The list is not cleared inside the loop, so numbering
                        ' continues across rows; the second location uses @p5 through @p9.
                        If Not IsNothing(BE.Locales) Then
                            sSQL_Delete_LocaPersona = "DELETE FROM M_PERSONAS_LOCALES WHERE idpersona=" & ParametroSQL(pLocaPersona, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_LocaPersona, pLocaPersona) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_LocaPersona = "" : pLocaPersona.Clear() : oDbCommand.Dispose()

                            it = BE.Locales.GetEnumerator
                            Do While (it.MoveNext())
                                oLocalesBE = CType(it.Current, Persona_BE.LocalesBE)
                                sSQL_Delete_LocaPersona = sSQL_Delete_LocaPersona & _
                                    "INSERT INTO M_PERSONAS_LOCALES " & _
                                    "(idpersona,idagencia,idzona,ubigeo,DIRECCION) " & _
                                    "VALUES " & _
                                    "(" & ParametroSQL(pLocaPersona, BE.IdPersona) & "," & ParametroSQL(pLocaPersona, oLocalesBE.IDAGENCIA) & "," & ParametroSQL(pLocaPersona, oLocalesBE.IDZONA) & "," & ParametroSQL(pLocaPersona, oLocalesBE.UBIGEO) & "," & _
                                    ParametroSQL(pLocaPersona, oLocalesBE.DIRECCION) & _
                                    "); "
                            Loop
                        End If

                        ' The affiliates DELETE runs now. In the loop, Fecha_Inscripcion is passed
                        ' through Definiciones.MiFecha before it is bound.
                        If Not IsNothing(BE.Afiliados) Then
                            sSQL_Delete_Afil = "DELETE FROM m_personas_afiliados WHERE idpersona=" & ParametroSQL(pAfil, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Afil, pAfil) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Afil = "" : pAfil.Clear() : oDbCommand.Dispose()

                            it = BE.Afiliados.GetEnumerator
                            Do While (it.MoveNext())
                                oAfiliadoBE = CType(it.Current, Persona_BE.AfiliadoBE)
                                pAfil.Clear()
                                sSQL_Delete_Afil = _
                                    "INSERT INTO m_personas_afiliados " & _
                                    "(idpersona,contacto,fecha_inscripcion,obs) " & _
                                    "VALUES " & _
                                    "(" & ParametroSQL(pAfil, BE.IdPersona) & "," & ParametroSQL(pAfil, oAfiliadoBE.Contacto) & "," & _
                                    ParametroSQL(pAfil, TelviZo.BusinessEntities.Definiciones.MiFecha(oAfiliadoBE.Fecha_Inscripcion)) & "," & _
                                    ParametroSQL(pAfil, oAfiliadoBE.Obs) & _
                                    ")"
                            Loop
                        End If

                        ' Legal representatives follow the same pattern of an immediate DELETE and
                        ' a kept INSERT, with nine columns per row.
                        If Not IsNothing(BE.Legales) Then
                            sSQL_Delete_Lega = "DELETE FROM m_personas_legal WHERE idpersona=" & ParametroSQL(pLega, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Lega, pLega) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Lega = "" : pLega.Clear() : oDbCommand.Dispose()

                            it = BE.Legales.GetEnumerator
                            Do While (it.MoveNext())
                                oLegalBE = CType(it.Current, Persona_BE.LegalBE)
                                pLega.Clear()
                                sSQL_Delete_Lega = _
                                    "INSERT INTO m_personas_legal " & _
                                    "(idpersona,representante_legal,tipo_identidad,numero_identidad," & _
                                    "telefono,movil,nextel,codigo_ubigeo,direccion) " & _
                                    "VALUES " & _
                                    "(" & ParametroSQL(pLega, BE.IdPersona) & "," & ParametroSQL(pLega, oLegalBE.Representante_Legal) & "," & ParametroSQL(pLega, oLegalBE.Tipo_Identidad) & "," & _
                                    ParametroSQL(pLega, oLegalBE.Numero_Identidad) & "," & ParametroSQL(pLega, oLegalBE.Telefono) & "," & _
                                    ParametroSQL(pLega, oLegalBE.Movil) & "," & ParametroSQL(pLega, oLegalBE.Nextel) & "," & _
                                    ParametroSQL(pLega, oLegalBE.Codigo_Ubigeo) & "," & ParametroSQL(pLega, oLegalBE.Direccion) & _
                                    ")"

                            Loop
                        End If

                        ' The salesperson assignment is updated in place rather than deleted and
                        ' inserted again, so no DELETE runs for this table.
                        If Not IsNothing(BE.ClienteVendedores) Then

                            it = BE.ClienteVendedores.GetEnumerator
                            Do While (it.MoveNext())

                                oClienteVendedoresBE = CType(it.Current, Persona_BE.clienteVendedoresBE)
                                pClientesVendedores.Clear()
                                sSQL_Update_Clientes_Vendedores = "update m_personas_clientes_vendedores  set idvendedor=" & ParametroSQL(pClientesVendedores, oClienteVendedoresBE.IdVendedor) & " where IdPersona =" & ParametroSQL(pClientesVendedores, BE.IdPersona)

                            Loop
                        End If


                        ' Contacts are deleted now and collected into one multi-statement batch.
                        ' The list keeps growing, so with 14 columns per row the first contact
                        ' uses @p0 to @p13 and the second uses @p14 to @p27.
                        If Not IsNothing(BE.Contactos) Then
                            sSQL_Delete_Conta = "DELETE FROM m_personas_contacto WHERE idpersona=" & ParametroSQL(pConta, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Conta, pConta)
                            oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Conta = ""
                            pConta.Clear()
                            oDbCommand.Dispose()

                            it = BE.Contactos.GetEnumerator
                            Do While (it.MoveNext())
                                oContactoBE = CType(it.Current, Persona_BE.ContactoBE)
                                contador_contacto += 1

                                ' A blank or whitespace-only contact Email1 falls back to the
                                ' person's EMail1, and a blank Celular falls back to the person's
                                ' Movil. For example, an Email1 of "  " stores BE.EMail1. Email1
                                ' and Celular must not be Nothing because Trim is called on them.
                                sSQL_Delete_Conta = String.Concat(sSQL_Delete_Conta,
                                                                  "INSERT INTO m_personas_contacto (",
                                                                  "idpersona,secuencia,",
                                                                  "contacto,email1,",
                                                                  "email2,codigo_estado,",
                                                                  "telefono,celular,",
                                                                  "telefono2,direccion,",
                                                                  "cargo,nextel,ciudad,flag_compras) ",
                                                                  "VALUES (",
                                                                  ParametroSQL(pConta, BE.IdPersona), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Secuencia), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Contacto), ",",
                                                                  ParametroSQL(pConta, IIf(oContactoBE.Email1.Trim().Length = 0,
                                                                      BE.EMail1,
                                                                      oContactoBE.Email1)), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Email2), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Codigo_Estado), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Telefono), ",",
                                                                  ParametroSQL(pConta, IIf(oContactoBE.Celular.Trim().Length = 0,
                                                                      BE.Movil,
                                                                      oContactoBE.Celular)), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Telefono2), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Direccion), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Cargo), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Nextel), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Ciudad), ",",
                                                                  ParametroSQL(pConta, oContactoBE.Flag_Compras), "); ")
                            Loop
                        End If

                        ' Bank accounts follow the contact pattern: an immediate DELETE, then one
                        ' batch with 12 columns per row, and contador_cuenta_banco counting the
                        ' rows so the result can be checked before committing.
                        If Not IsNothing(BE.CuentasBancos) Then
                            sSQL_Delete_Cuen_Bco = "DELETE FROM m_personas_cuenta_banco WHERE idpersona=" & ParametroSQL(pCuenBco, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Cuen_Bco, pCuenBco) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Cuen_Bco = "" : pCuenBco.Clear() : oDbCommand.Dispose()

                            it = BE.CuentasBancos.GetEnumerator
                            Do While (it.MoveNext())
                                oCuentaBancoBE = CType(it.Current, Persona_BE.CuentaBancoBE)
                                contador_cuenta_banco += 1

                                sSQL_Delete_Cuen_Bco = sSQL_Delete_Cuen_Bco & _
                                    "INSERT INTO m_personas_cuenta_banco " & _
                                    "(idpersona,secuencia,codigo_banco,codigo_moneda,numero_cuenta,codigo_estado,flag_detraccion,tipo_cuenta,flag_compras ,flag_cts,flag_proveedores,cci) " & _
                                    "VALUES " & _
                                    "(" & ParametroSQL(pCuenBco, BE.IdPersona) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.Secuencia) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.Codigo_Banco) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.Codigo_Moneda) & "," & _
                                    ParametroSQL(pCuenBco, oCuentaBancoBE.Numero_Cuenta) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.Codigo_Estado) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.Flag_Detraccion) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.Tipo_Cuenta) & "," & _
                                    ParametroSQL(pCuenBco, oCuentaBancoBE.flag_compras) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.flag_cts) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.flag_proveedores) & "," & ParametroSQL(pCuenBco, oCuentaBancoBE.cci) & _
                                    "); "
                            Loop
                        End If

                        ' Sales channels are deleted now and their INSERTs are batched. An Idlista
                        ' or Idprecio of 0 is stored as NULL.
                        If Not IsNothing(BE.CanalVenta) Then
                            sSQL_Delete_Canal_Venta = "delete from m_personas_clientes_canal_venta where idpersona=" & ParametroSQL(pCanalVenta, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Canal_Venta, pCanalVenta) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Canal_Venta = "" : pCanalVenta.Clear() : oDbCommand.Dispose()

                            Dim oCanal As Persona_BE.ClienteCanalVenta
                            it = BE.CanalVenta.GetEnumerator
                            Do While (it.MoveNext())
                                oCanal = CType(it.Current, Persona_BE.ClienteCanalVenta)
                                sSQL_Delete_Canal_Venta = sSQL_Delete_Canal_Venta & _
                                    "insert into m_personas_clientes_canal_venta (idpersona,idcanal,idlista,idprecio,flag_requiere_ubigeo ) " & _
                                    "values(" & ParametroSQL(pCanalVenta, BE.IdPersona) & "," & ParametroSQL(pCanalVenta, oCanal.Idcanal) & "," & _
                                    ParametroSQL(pCanalVenta, IIf(oCanal.Idlista = 0, DBNull.Value, oCanal.Idlista)) & "," & _
                                    ParametroSQL(pCanalVenta, IIf(oCanal.Idprecio = 0, DBNull.Value, oCanal.Idprecio)) & "," & _
                                    ParametroSQL(pCanalVenta, oCanal.flag_requiere_ubigeo) & _
                                    "); "
                            Loop
                        End If

                        ' Only the exact value "S" replaces the client row. The existing row is
                        ' deleted and a single insert is prepared, and because pCliente was
                        ' cleared first, that insert binds IdPersona as @p0.
                        If BE.Flag_Cliente_Proveedor = "S" Then
                            sSQL_Delete_Cliente = "delete from m_personas_clientes WHERE idpersona=" & ParametroSQL(pCliente, BE.IdPersona)
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Cliente, pCliente) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            sSQL_Delete_Cliente = "" : pCliente.Clear() : oDbCommand.Dispose()
                            sSQL_Delete_Cliente = "insert into m_personas_clientes (idpersona) values (" & ParametroSQL(pCliente, BE.IdPersona) & ")"

                        End If
                        ' From here the kept statements run in a fixed order. All DELETEs have
                        ' already run, so the inserts never collide with the old rows.
                        If sSQL_Delete_Cliente <> "" Then
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Cliente, pCliente) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                        End If


                        If sSQL_Delete_Canal_Venta <> "" Then
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Canal_Venta, pCanalVenta) : oDbCommand.CommandTimeout = 100000000
                            oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                        End If


                        ' rpta starts at 1 so that when there is no provider statement the chain
                        ' continues as if the expected single row was inserted.
                        Dim rpta As Integer = 1
                        If sSQL_Delete_Proveedores <> "" Then
                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Proveedores, pProveedores) : oDbCommand.CommandTimeout = 100000000
                            rpta = oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                        End If

                        ' Each step below runs only if the previous check passed; any mismatch
                        ' falls through to the rollback after the nested Ifs.
                        If rpta = 1 Then
                            ' The row count of the location batch is not read, so it does not
                            ' affect whether the transaction commits.
                            If sSQL_Delete_LocaPersona <> "" Then
                                oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_LocaPersona, pLocaPersona) : oDbCommand.CommandTimeout = 100000000
                                oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                            End If

                            ' Affiliates and legal representatives must each report exactly one
                            ' affected row, and both default to 1 when nothing is pending.
                            Dim rptafil As Integer = 1
                            If sSQL_Delete_Afil <> "" Then
                                oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Afil, pAfil) : oDbCommand.CommandTimeout = 100000000
                                rptafil = oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)

                            End If
                            If rptafil = 1 Then
                                Dim rptlega As Integer = 1
                                If sSQL_Delete_Lega <> "" Then
                                    oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Lega, pLega) : oDbCommand.CommandTimeout = 100000000
                                    rptlega = oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                                End If
                                If rptlega = 1 Then
                                    ' rptcont starts at 0 so that with no contact batch it equals
                                    ' a contador_contacto of 0. With SQL Server, a batch of
                                    ' INSERTs reports the total rows across its statements, so
                                    ' three contacts must report 3.
                                    Dim rptcont As Integer = 0
                                    If sSQL_Delete_Conta <> "" Then
                                        oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Conta, pConta) : oDbCommand.CommandTimeout = 100000000
                                        rptcont = oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                                    End If

                                    ' The salesperson update runs whenever its text is set, and
                                    ' its row count is not checked.
                                    If sSQL_Update_Clientes_Vendedores <> "" Then
                                        oDbCommand = CrearComandoSQL(oDataBase, sSQL_Update_Clientes_Vendedores, pClientesVendedores) : oDbCommand.CommandTimeout = 100000000
                                        oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                                    End If

                                    If rptcont = contador_contacto Then
                                        Dim rptcontbanco As Integer = 0
                                        If sSQL_Delete_Cuen_Bco <> "" Then
                                            oDbCommand = CrearComandoSQL(oDataBase, sSQL_Delete_Cuen_Bco, pCuenBco) : oDbCommand.CommandTimeout = 100000000
                                            rptcontbanco = oDataBase.ExecuteNonQuery(oDbCommand, dbTransaction)
                                        End If
                                        ' The commit happens only when the bank batch's total
                                        ' matches the counted accounts; for example 2 accounts
                                        ' must report 2, and no accounts means 0 rows with no
                                        ' batch run.
                                        If rptcontbanco = contador_cuenta_banco Then
                                            dbTransaction.Commit() : Return True
                                        End If

                                    ElseIf rptcont = 0 Then
                                        dbTransaction.Commit() : Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Any path that did not commit and return ends here with a rollback and False.
                    dbTransaction.Rollback() : Return False
                Catch ex As Exception
                    ' The rollback runs before the exception is raised again; the new Exception
                    ' keeps only the message, not the original type or stack trace.
                    dbTransaction.Rollback() : Throw New Exception(ex.Message)
                End Try
            Finally
                ' The connection is disposed whether the method commits, rolls back or throws.
                If Not dbConnection Is Nothing Then dbConnection.Dispose()
            End Try
        Catch ex As Exception
            ' Errors from opening the connection or starting the transaction are also raised again
            ' as a plain Exception that carries only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
