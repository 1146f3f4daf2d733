' Builds an unsaved accounting voucher (Voucher_BE) from a credit header, a table of source
' documents and a table of installments. Each source row becomes voucher lines in one of two ways:
' it is expanded into its provision's detail lines, or it becomes a single line whose account
' comes from a chain of checks on row fields, document flags, person data and AppSettings keys. A
' row with a non-zero exchange difference adds one more line. Each installment adds a debit line.
' Running totals in both currencies then decide whether a rounding line is added or an
' out-of-balance message is set.
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration
Imports TelviZo.BusinessEntities

''' <summary>
''' Holds only shared functions, so it keeps no state of its own between calls; all lookups go
''' through other DAO classes and AppSettings.
''' </summary>
Public Class Asiento_DAO
    ''' <summary>
    ''' BE supplies the voucher header (date, gloss, currency, exchange rate, person, project), TB
    ''' the documents being settled, and TB_Cuota the installments. Every field read from TB, Tbd
    ''' and TB_Cuota is indexed by column name, so a table missing any of these columns, or holding
    ''' a DBNull where a string or number is expected, raises an error that is rethrown at the end.
    ''' </summary>
    Public Shared Function Asiento_Documento_Letra_x_Cobrar(ByVal BE As Credito_BE, ByVal TB As DataTable, ByVal TB_Cuota As DataTable) As Voucher_BE
        Dim Entidad_Voucher As New Voucher_BE
        Try
            Dim i As Integer
            ' The _h totals collect every line whose DH is "D" and the _d totals collect all other
            ' lines. The balancing and out-of-balance checks at the end compare these pairs, so
            ' any new line type must add its absolute amount to the matching total.
            Dim importe_soles_d, importe_soles_h, importe_dolares_d, importe_dolares_h As Decimal
            Dim Be_Detalle As Voucher_BE.DetalleBE
            Dim Lista_Detalles As List(Of Voucher_BE.DetalleBE)
            ' Runs with the voucher year before any account key is read from AppSettings below, so
            ' keep this call ahead of those reads.
            General_DAO.ConfigurationManager_Cuenta_Automatica(BE.Fecha.Year)
            importe_soles_d = 0.0
            importe_dolares_d = 0.0
            importe_soles_h = 0.0
            importe_dolares_h = 0.0
            ' The audit id comes from the existing voucher with BE.IdVoucher, so the returned
            ' entity is tied to that voucher.
            Entidad_Voucher.IdAuditoria = Voucher_DAO.Obtener_IdAuditoria(BE.IdVoucher)
            Entidad_Voucher.IdVoucher = BE.IdVoucher
            Entidad_Voucher.Anio = BE.Fecha.Year
            Entidad_Voucher.Mes = BE.Fecha.Month
            Entidad_Voucher.Codigo_Libro = ConfigurationManager.AppSettings("codigo_libro_letra_x_cobrar")
            Entidad_Voucher.Fecha = BE.Fecha
            Entidad_Voucher.Glosa = BE.Glosa
            Entidad_Voucher.Tipo_Cambio = BE.Tipo_Cambio
            Entidad_Voucher.Flag_Automatico = "S"
            Entidad_Voucher.Codigo_Moneda = BE.Codigo_Moneda
            ' Code "01" maps to "S" and every other currency code maps to "$". The same mapping is
            ' repeated for each line type below.
            If BE.Codigo_Moneda = "01" Then
                Entidad_Voucher.Moneda = "S"
            Else
                Entidad_Voucher.Moneda = "$"
            End If
            ' i is one running sequence across every line type in this order: source rows (or
            ' their provision details), exchange-difference lines, installments, then the
            ' balancing line. Each added line increments it first, so numbering starts at 1 with
            ' no gaps.
            i = 0
            Lista_Detalles = New List(Of Voucher_BE.DetalleBE)
            '--- Ingreso del Asiento de Provision
            For Each Fila As DataRow In TB.Rows
                ' A row is expanded into its provision details only when all three hold: it is
                ' registered ("N"), it has a provision id, and its document type has flag_opago
                ' "S". Because VB's And does not short-circuit, Obtener_Flag is called for every
                ' row, even when the first two tests already fail.
                If Fila("no_registrado") = "N" And Fila("idprovision") > 0 And Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_opago") = "S" Then
                    Dim Tbd As New DataTable
                    Tbd = Provision_DAO.Listar_Todos_Detalles(Fila("idprovision"))
                    ' Each provision detail becomes its own line, so one source row can add many
                    ' lines, or none if the provision has no details.
                    For Each Fila_Detalle As DataRow In Tbd.Rows
                        i = i + 1
                        Be_Detalle = New Voucher_BE.DetalleBE
                        Be_Detalle.Secuencia = i
                        ' The account is taken from the first non-empty source: the explicit
                        ' account, then the budget item's account, then the concept's account. The
                        ' lookup year comes from the detail's own date, not from the voucher date.
                        ' If all three are empty, Cuenta is left unset.
                        If Trim(Fila_Detalle("cuenta")) <> "" Then
                            Be_Detalle.Cuenta = Trim(Fila_Detalle("cuenta"))
                        ElseIf Trim(Fila_Detalle("partida")) <> "" Then
                            Be_Detalle.Cuenta = Partida_DAO.Obtener_Cuenta(Trim(Fila_Detalle("partida")), CDate(Fila_Detalle("fecha")).Year)
                        ElseIf Fila_Detalle("codigo_concepto") <> 0 Then
                            Be_Detalle.Cuenta = Concepto_DAO.Obtener_Cuenta(Fila_Detalle("codigo_concepto"), CDate(Fila_Detalle("fecha")).Year)
                        End If
                        Be_Detalle.Partida = Trim(Fila_Detalle("partida"))
                        Be_Detalle.Codigo_Concepto = Fila_Detalle("codigo_concepto")
                        Be_Detalle.IdAnexo = Fila_Detalle("idanexo")
                        Be_Detalle.Tipo_Persona = Fila_Detalle("tipo_persona")
                        Be_Detalle.IdPersona = Fila_Detalle("idpersona")
                        Be_Detalle.Glosa = Fila_Detalle("glosa")
                        Be_Detalle.Codigo_Documento = Trim(Fila_Detalle("codigo_documento"))
                        Be_Detalle.Documento = Trim(Fila_Detalle("documento"))
                        Be_Detalle.Centro_Costo = Trim(Fila_Detalle("centro_costo"))
                        Be_Detalle.DH = Fila_Detalle("dh")
                        Be_Detalle.Analitico = Fila_Detalle("analitico_contable")
                        ' Detail lines keep their own date and exchange rate. Project and the
                        ' work-area fields further down come from the parent source row instead.
                        Be_Detalle.Fecha = Fila_Detalle("fecha")
                        Be_Detalle.Fecha_Vencimiento = Nothing
                        Be_Detalle.IdProyecto = Fila("idproyecto")
                        Be_Detalle.Flag_Inafecto = "S"
                        Be_Detalle.Flag_Afecto = "N"
                        Be_Detalle.Tipo_Cambio = Fila_Detalle("tipo_cambio")
                        Be_Detalle.Codigo_Moneda = Fila_Detalle("codigo_moneda")
                        If Fila_Detalle("codigo_moneda") = "01" Then
                            Be_Detalle.Moneda = "S"
                        Else
                            Be_Detalle.Moneda = "$"
                        End If
                        ' The stored line amounts keep their sign. The totals below add absolute
                        ' values, so a negative detail still counts toward its DH side. Format "n"
                        ' rounds to two decimals through a culture-formatted string that is
                        ' implicitly converted back to Decimal: for example, 1234.567 becomes
                        ' "1,234.57" and adds 1234.57.
                        Be_Detalle.Importe_Soles = Format(Fila_Detalle("importe_soles"), "n")
                        Be_Detalle.Importe_Dolares = Format(Fila_Detalle("importe_dolares"), "n")
                        If Fila_Detalle("dh") = "D" Then
                            importe_soles_h = importe_soles_h + Format(Math.Abs(Fila_Detalle("importe_soles")), "n")
                            importe_dolares_h = importe_dolares_h + Format(Math.Abs(Fila_Detalle("importe_dolares")), "n")
                        Else
                            importe_soles_d = importe_soles_d + Format(Math.Abs(Fila_Detalle("importe_soles")), "n")
                            importe_dolares_d = importe_dolares_d + Format(Math.Abs(Fila_Detalle("importe_dolares")), "n")
                        End If
                        Be_Detalle.Area_trabajo = Fila("area_trabajo")
                        Be_Detalle.Area_Trabajo_Gasto_Aprobacion = Fila("area_trabajo_gasto_aprobacion")
                        Be_Detalle.Codigo_Usuario_Gasto_Aprobacion = Trim(Fila("codigo_usuario_gasto_aprobacion"))
                        Lista_Detalles.Add(Be_Detalle)
                    Next
                Else 'Obligacion Financiera (Cuenta por Pagar)
                    ' Reached for any row that is not expanded above: unregistered rows, rows
                    ' without a provision, or rows whose document lacks flag_opago. Each such row
                    ' adds exactly one line.
                    i = i + 1
                    Be_Detalle = New Voucher_BE.DetalleBE
                    Be_Detalle.Secuencia = i
                    ' Registered rows pick their account from the provision branch, else from the
                    ' transaction branch. A registered row with neither a provision nor a
                    ' transaction leaves Cuenta unset.
                    If Fila("no_registrado") = "N" Then
                        If Fila("idprovision") > 0 Then
                            ' For a provisioned row, the explicit account, budget item and concept
                            ' are tried first, using the voucher year. Only when all three are
                            ' empty does the payable account come from AppSettings by currency and
                            ' document type.
                            If Trim(Fila("cuenta")) <> "" Then
                                Be_Detalle.Cuenta = Trim(Fila("cuenta"))
                            ElseIf Trim(Fila("partida")) <> "" Then
                                Be_Detalle.Cuenta = Partida_DAO.Obtener_Cuenta(Trim(Fila("partida")), BE.Fecha.Year)
                            ElseIf Fila("codigo_concepto") <> 0 Then
                                Be_Detalle.Cuenta = Concepto_DAO.Obtener_Cuenta(Fila("codigo_concepto"), BE.Fecha.Year)
                            ElseIf Fila("codigo_moneda") = "01" Then
                                ' Document flags are tested in a fixed order: purchase, then fee
                                ' receipt, retention, bill and board allowance. The first flag
                                ' equal to "S" wins, and no match leaves Cuenta unset. Within
                                ' purchases, the DUA flag comes before the person checks, and the
                                ' foreign-and-related check must stay ahead of the foreign-only
                                ' and related-only checks or it could never be reached.
                                If Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_compra") = "S" Then 'compra
                                    If Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_dua") = "S" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_dua_mn")
                                    ElseIf Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" And Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_exterior")
                                    ElseIf Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_exterior")
                                    ElseIf Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_mn")
                                    Else
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_mn")
                                    End If
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_rph") = "S" Then 'recibo por Honorario
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_rh_x_pagar_mn")
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_retencion") = "S" Then
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_retencion_igv_x_pagar_mn")
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_letra") = "S" Then
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_letra_x_pagar_mn")
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_dieta_directorio") = "S" Then 'dieta por Directorio
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_dd_x_pagar_mn")
                                End If
                            Else
                                ' Foreign-currency mirror of the branch above with the _me keys.
                                ' The foreign-and-related and foreign-only keys are the same as in
                                ' the local-currency branch.
                                If Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_compra") = "S" Then 'compra
                                    If Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_dua") = "S" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_dua_me")
                                    ElseIf Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" And Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_exterior")
                                    ElseIf Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_exterior")
                                    ElseIf Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_empresa_vinculada_me")
                                    Else
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_pagar_me")
                                    End If
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_rph") = "S" Then 'recibo por Honorario
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_rh_x_pagar_me")
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_retencion") = "S" Then
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_retencion_igv_x_pagar_me")
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_letra") = "S" Then
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_letra_x_pagar_me")
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_dieta_directorio") = "S" Then 'dieta por Directorio
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_dd_x_pagar_me")
                                End If
                            End If
                        ElseIf Fila("idtransaccion") > 0 Then 'Ingreso del Asiento por Transaccion(Contabilidad)
                            ' Rows with a transaction but no provision get receivable accounts.
                            ' Only sales documents and documents flagged flag_letraxcobrar are
                            ' assigned, and any other document type leaves Cuenta unset.
                            If Fila("codigo_moneda") = "01" Then
                                If Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_venta") = "S" Then
                                    ' The person checks follow the same order as the payable side:
                                    ' foreign and related, then foreign, then related. Only after
                                    ' all three fail is the document code tested.
                                    If Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" And Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_empresa_vinculada_exterior")
                                    ElseIf Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_exterior")
                                    ElseIf Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_empresa_vinculada_mn")
                                    ElseIf Fila("codigo_documento") = "002" Or Fila("codigo_documento") = "025" Then
                                        ' Document codes "002" and "025" select the bv receivable
                                        ' key. Every other sales document falls through to the ft
                                        ' key.
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_bv_x_cobrar_mn")
                                    Else
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_mn")
                                    End If
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_letraxcobrar") = "S" Then
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_letra_x_cobrar_mn")
                                End If
                            Else
                                ' Foreign-currency version of the receivable choice. It uses the
                                ' same check order, with _me keys where a currency-specific key
                                ' exists.
                                If Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_venta") = "S" Then
                                    If Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" And Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_empresa_vinculada_exterior")
                                    ElseIf Persona_DAO.Obtener_Variable(Fila("idpersona"), "flag_extranjero", Fila("analitico")) = "S" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_exterior")
                                    ElseIf Persona_DAO.Contar_Registro_Vinculada(Fila("idpersona"), Fila("analitico")) > 0 Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_empresa_vinculada_me")
                                    ElseIf Fila("codigo_documento") = "002" Or Fila("codigo_documento") = "025" Then
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_bv_x_cobrar_me")
                                    Else
                                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ft_x_cobrar_me")
                                    End If
                                ElseIf Documento_DAO.Obtener_Flag(Fila("codigo_documento"), "flag_letraxcobrar") = "S" Then
                                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_letra_x_cobrar_me")
                                End If
                            End If
                        End If
                    Else
                        ' Unregistered rows use only the explicit account, then the budget item,
                        ' then the concept (voucher year). No document-based fallback applies, so
                        ' Cuenta can stay unset.
                        If Trim(Fila("cuenta")) <> "" Then
                            Be_Detalle.Cuenta = Trim(Fila("cuenta"))
                        ElseIf Trim(Fila("partida")) <> "" Then
                            Be_Detalle.Cuenta = Partida_DAO.Obtener_Cuenta(Trim(Fila("partida")), BE.Fecha.Year)
                        ElseIf Fila("codigo_concepto") <> 0 Then
                            Be_Detalle.Cuenta = Concepto_DAO.Obtener_Cuenta(Fila("codigo_concepto"), BE.Fecha.Year)
                        End If
                    End If
                    Be_Detalle.Partida = Trim(Fila("partida"))
                    Be_Detalle.Codigo_Concepto = Fila("codigo_concepto")
                    Be_Detalle.IdAnexo = Fila("idanexo")
                    Be_Detalle.Tipo_Persona = Fila("tipo_persona")
                    Be_Detalle.IdPersona = Fila("idpersona")
                    Be_Detalle.Glosa = Fila("glosa")
                    Be_Detalle.Codigo_Documento = Trim(Fila("codigo_documento"))
                    Be_Detalle.Documento = Trim(Fila("documento"))
                    Be_Detalle.Centro_Costo = Trim(Fila("centro_costo"))
                    Be_Detalle.DH = Fila("dh")
                    Be_Detalle.Analitico = Fila("analitico")
                    ' Single-row lines take the voucher date rather than a row date. The analitico
                    ' column here is "analitico", whereas provision details read
                    ' "analitico_contable".
                    Be_Detalle.Fecha = BE.Fecha
                    Be_Detalle.Fecha_Vencimiento = Nothing
                    Be_Detalle.IdProyecto = Fila("idproyecto")
                    Be_Detalle.Flag_Inafecto = "S"
                    Be_Detalle.Flag_Afecto = "N"
                    Be_Detalle.Tipo_Cambio = Fila("tipo_cambio")
                    Be_Detalle.Codigo_Moneda = Fila("codigo_moneda")
                    If Fila("codigo_moneda") = "01" Then
                        Be_Detalle.Moneda = "S"
                    Else
                        Be_Detalle.Moneda = "$"
                    End If
                    ' These lines use the row totals (total_soles/total_dolares), while provision
                    ' details use importe_soles/importe_dolares. The totals follow the same
                    ' absolute-value and two-decimal rounding rule.
                    Be_Detalle.Importe_Soles = Format(Fila("total_soles"), "n")
                    Be_Detalle.Importe_Dolares = Format(Fila("total_dolares"), "n")
                    If Fila("dh") = "D" Then
                        importe_soles_h = importe_soles_h + Format(Math.Abs(Fila("total_soles")), "n")
                        importe_dolares_h = importe_dolares_h + Format(Math.Abs(Fila("total_dolares")), "n")
                    Else
                        importe_soles_d = importe_soles_d + Format(Math.Abs(Fila("total_soles")), "n")
                        importe_dolares_d = importe_dolares_d + Format(Math.Abs(Fila("total_dolares")), "n")
                    End If
                    Be_Detalle.Area_trabajo = Fila("area_trabajo")
                    Be_Detalle.Area_Trabajo_Gasto_Aprobacion = Fila("area_trabajo_gasto_aprobacion")
                    Be_Detalle.Codigo_Usuario_Gasto_Aprobacion = Trim(Fila("codigo_usuario_gasto_aprobacion"))
                    Lista_Detalles.Add(Be_Detalle)
                End If
                ' A non-zero dtc adds one exchange-difference line after the row's own line or
                ' lines, whichever branch produced them. It uses the voucher's currency and rate,
                ' not the row's.
                If Fila("dtc") <> 0.0# Then
                    i = i + 1
                    Be_Detalle = New Voucher_BE.DetalleBE
                    Be_Detalle.Secuencia = i
                    Be_Detalle.Partida = Trim(Fila("partida"))
                    Be_Detalle.Codigo_Concepto = Fila("codigo_concepto")
                    Be_Detalle.Tipo_Persona = Fila("tipo_persona")
                    Be_Detalle.IdPersona = Fila("idpersona")
                    Be_Detalle.Glosa = Fila("glosa")
                    Be_Detalle.Codigo_Documento = Trim(Fila("codigo_documento"))
                    Be_Detalle.Documento = Trim(Fila("documento"))
                    Be_Detalle.Analitico = Fila("analitico")
                    Be_Detalle.Fecha = BE.Fecha
                    Be_Detalle.Fecha_Vencimiento = Nothing
                    Be_Detalle.IdProyecto = BE.IdProyecto
                    Be_Detalle.Flag_Inafecto = "S"
                    Be_Detalle.Flag_Afecto = "N"
                    Be_Detalle.Tipo_Cambio = Entidad_Voucher.Tipo_Cambio
                    Be_Detalle.Codigo_Moneda = Entidad_Voucher.Codigo_Moneda
                    Be_Detalle.Moneda = Entidad_Voucher.Moneda
                    ' A positive dtc becomes a "D" line on the loss account. A negative one
                    ' becomes an "H" line on the gain account.
                    If Fila("dtc") > 0 Then
                        Be_Detalle.DH = "D"
                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_perdida_x_diferencia_cambio")
                    Else
                        Be_Detalle.DH = "H"
                        Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ganancia_x_diferencia_cambio")
                    End If
                    ' The signed dtc goes only into the column of the voucher currency, with the
                    ' other column set to zero. Its absolute value feeds that currency's total.
                    ' For example, dtc −12.50 on a "01" voucher gives an "H" line with
                    ' Importe_Soles −12.50 and adds 12.50 to importe_soles_d.
                    If Entidad_Voucher.Codigo_Moneda = "01" Then
                        Be_Detalle.Importe_Soles = Format(Fila("dtc"), "n")
                        Be_Detalle.Importe_Dolares = 0.0#
                        If Fila("dtc") > 0 Then
                            importe_soles_h = importe_soles_h + Format(Math.Abs(Fila("dtc")), "n")
                        Else
                            importe_soles_d = importe_soles_d + Format(Math.Abs(Fila("dtc")), "n")
                        End If
                    Else
                        Be_Detalle.Importe_Soles = 0.0#
                        Be_Detalle.Importe_Dolares = Format(Fila("dtc"), "n")
                        If Fila("dtc") > 0 Then
                            importe_dolares_h = importe_dolares_h + Format(Math.Abs(Fila("dtc")), "n")
                        Else
                            importe_dolares_d = importe_dolares_d + Format(Math.Abs(Fila("dtc")), "n")
                        End If
                    End If
                    ' Cost center, annex and responsible-person data are copied only when the
                    ' chart of accounts marks them "S" for this account and year. Otherwise they
                    ' are blanked to "" or 0. This makes three lookups per line, each depending on
                    ' the Cuenta chosen just above.
                    If Plan_Contable_DAO.Obtener_Variable(Be_Detalle.Cuenta, Entidad_Voucher.Anio, "cc_obligatorio") = "S" Then
                        Be_Detalle.Centro_Costo = Trim(Fila("centro_costo"))
                    Else
                        Be_Detalle.Centro_Costo = ""
                    End If
                    If Plan_Contable_DAO.Obtener_Variable(Be_Detalle.Cuenta, Entidad_Voucher.Anio, "anexo_obligatorio") = "S" Then
                        Be_Detalle.IdAnexo = Fila("idanexo")
                    Else
                        Be_Detalle.IdAnexo = 0
                    End If
                    If Plan_Contable_DAO.Obtener_Variable(Be_Detalle.Cuenta, Entidad_Voucher.Anio, "flag_requiere_responsable") = "S" Then
                        Be_Detalle.Area_trabajo = Fila("area_trabajo")
                        Be_Detalle.Area_Trabajo_Gasto_Aprobacion = Fila("area_trabajo_gasto_aprobacion")
                        Be_Detalle.Codigo_Usuario_Gasto_Aprobacion = Trim(Fila("codigo_usuario_gasto_aprobacion"))
                    Else
                        Be_Detalle.Area_trabajo = 0
                        Be_Detalle.Area_Trabajo_Gasto_Aprobacion = 0
                        Be_Detalle.Codigo_Usuario_Gasto_Aprobacion = ""
                    End If
                    Lista_Detalles.Add(Be_Detalle)
                End If
            Next
            ' Each installment becomes one debit line on the bill receivable account for the
            ' credit's currency. Because DH is "D", its amounts go into the _h totals.
            For Each Fila As DataRow In TB_Cuota.Rows
                i = i + 1
                Be_Detalle = New Voucher_BE.DetalleBE
                Be_Detalle.Secuencia = i
                If BE.Codigo_Moneda = "01" Then
                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_letra_x_cobrar_mn")
                Else
                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_letra_x_cobrar_me")
                End If
                Be_Detalle.Partida = ""
                Be_Detalle.Codigo_Concepto = 0
                Be_Detalle.Tipo_Persona = BE.Tipo_Persona
                Be_Detalle.IdPersona = BE.IdPersona
                Be_Detalle.Glosa = BE.Glosa
                ' The document code is whichever document is flagged flag_letraxcobrar. The number
                ' is "001-" plus the installment number padded to seven digits: 45 becomes
                ' "001-0000045". A non-numeric documento value makes CInt fail.
                Be_Detalle.Codigo_Documento = Documento_DAO.Obtener_Codigo_Documento("flag_letraxcobrar")
                Be_Detalle.Documento = "001-" & CInt(Fila("documento")).ToString("0000000")
                Be_Detalle.Centro_Costo = ""
                Be_Detalle.DH = "D"
                ' Installment lines use the person's numero_identidad from BE.IdPersona rather
                ' than any value from TB_Cuota.
                Be_Detalle.Analitico = Persona_DAO.Obtener_Variable(BE.IdPersona, "numero_identidad", "")
                Be_Detalle.Fecha = BE.Fecha
                Be_Detalle.Fecha_Vencimiento = CDate(Fila("fecha_vence"))
                Be_Detalle.IdProyecto = BE.IdProyecto
                Be_Detalle.Flag_Inafecto = "S"
                Be_Detalle.Flag_Afecto = "N"
                Be_Detalle.Tipo_Cambio = BE.Tipo_Cambio
                Be_Detalle.Codigo_Moneda = BE.Codigo_Moneda
                If BE.Codigo_Moneda = "01" Then
                    Be_Detalle.Moneda = "S"
                Else
                    Be_Detalle.Moneda = "$"
                End If
                ' The other currency is derived from the already-rounded amount and then rounded
                ' again. For example, 1000 at a rate of 3.5 gives soles 1,000.00 and dollars
                ' 285.71 on a "01" credit, or soles 3,500.00 and dollars 1,000.00 otherwise. A
                ' zero Tipo_Cambio on a "01" credit makes the Decimal division fail.
                If BE.Codigo_Moneda = "01" Then
                    Be_Detalle.Importe_Soles = Format(Math.Abs(Fila("importe")), "n")
                    Be_Detalle.Importe_Dolares = Format(CDec(Format(Math.Abs(Fila("importe")), "n")) / BE.Tipo_Cambio, "n")
                    importe_soles_h = importe_soles_h + Format(Math.Abs(Fila("importe")), "n")
                    importe_dolares_h = importe_dolares_h + Format(CDec(Format(Math.Abs(Fila("importe")), "n")) / BE.Tipo_Cambio, "n")
                Else
                    Be_Detalle.Importe_Soles = Format(CDec(Format(Math.Abs(Fila("importe")), "n")) * BE.Tipo_Cambio, "n")
                    Be_Detalle.Importe_Dolares = Format(Math.Abs(Fila("importe")), "n")
                    importe_soles_h = importe_soles_h + Format(CDec(Format(Math.Abs(Fila("importe")), "n")) * BE.Tipo_Cambio, "n")
                    importe_dolares_h = importe_dolares_h + Format(Math.Abs(Fila("importe")), "n")
                End If
                Lista_Detalles.Add(Be_Detalle)
            Next
            ' A rounding line is added only when exactly one currency is out of balance. Its
            ' amount goes into that currency's column, whatever the voucher currency. When both
            ' currencies are balanced, or both are off, nothing is added here.
            If importe_soles_h = importe_soles_d And importe_dolares_h <> importe_dolares_d Then
                i = i + 1
                Be_Detalle = New Voucher_BE.DetalleBE
                Be_Detalle.Secuencia = i
                Be_Detalle.Partida = ""
                Be_Detalle.Codigo_Concepto = 0
                Be_Detalle.Tipo_Persona = BE.Tipo_Persona
                Be_Detalle.IdPersona = BE.IdPersona
                Be_Detalle.Glosa = BE.Glosa
                Be_Detalle.Codigo_Documento = ""
                Be_Detalle.Documento = ""
                Be_Detalle.Centro_Costo = ""
                Be_Detalle.Analitico = Persona_DAO.Obtener_Variable(BE.IdPersona, "numero_identidad", "")
                Be_Detalle.Fecha = BE.Fecha
                Be_Detalle.Fecha_Vencimiento = Nothing
                Be_Detalle.IdProyecto = BE.IdProyecto
                Be_Detalle.Flag_Inafecto = "S"
                Be_Detalle.Flag_Afecto = "N"
                Be_Detalle.Tipo_Cambio = Entidad_Voucher.Tipo_Cambio
                Be_Detalle.Codigo_Moneda = Entidad_Voucher.Codigo_Moneda
                Be_Detalle.Moneda = Entidad_Voucher.Moneda
                ' A larger "D" side (_h) is offset with an "H" line on the gain account, otherwise
                ' with a "D" line on the loss account. For example, dollars _h 285.71 against _d
                ' 285.70 adds an "H" gain line for 0.01 with zero soles.
                If importe_dolares_h > importe_dolares_d Then
                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ganancia_x_diferencia_cambio")
                    Be_Detalle.DH = "H"
                    Be_Detalle.Importe_Soles = 0.0#
                    Be_Detalle.Importe_Dolares = Format(importe_dolares_h - importe_dolares_d, "n")
                Else
                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_perdida_x_diferencia_cambio")
                    Be_Detalle.DH = "D"
                    Be_Detalle.Importe_Soles = 0.0#
                    Be_Detalle.Importe_Dolares = Format(importe_dolares_d - importe_dolares_h, "n")
                End If
                Lista_Detalles.Add(Be_Detalle)
            ElseIf importe_dolares_h = importe_dolares_d And importe_soles_h <> importe_soles_d Then
                i = i + 1
                Be_Detalle = New Voucher_BE.DetalleBE
                Be_Detalle.Secuencia = i
                Be_Detalle.Partida = ""
                Be_Detalle.Codigo_Concepto = 0
                Be_Detalle.Tipo_Persona = BE.Tipo_Persona
                Be_Detalle.IdPersona = BE.IdPersona
                Be_Detalle.Glosa = BE.Glosa
                Be_Detalle.Codigo_Documento = ""
                Be_Detalle.Documento = ""
                Be_Detalle.Centro_Costo = ""
                Be_Detalle.Analitico = Persona_DAO.Obtener_Variable(BE.IdPersona, "numero_identidad", "")
                Be_Detalle.Fecha = BE.Fecha
                Be_Detalle.Fecha_Vencimiento = Nothing
                Be_Detalle.IdProyecto = BE.IdProyecto
                Be_Detalle.Flag_Inafecto = "S"
                Be_Detalle.Flag_Afecto = "N"
                Be_Detalle.Tipo_Cambio = Entidad_Voucher.Tipo_Cambio
                Be_Detalle.Codigo_Moneda = Entidad_Voucher.Codigo_Moneda
                Be_Detalle.Moneda = Entidad_Voucher.Moneda
                ' Same rule for soles: the difference is always positive and goes on the side that
                ' brings the two soles totals level.
                If importe_soles_h > importe_soles_d Then
                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_ganancia_x_diferencia_cambio")
                    Be_Detalle.DH = "H"
                    Be_Detalle.Importe_Soles = Format(importe_soles_h - importe_soles_d, "n")
                    Be_Detalle.Importe_Dolares = 0.0#
                Else
                    Be_Detalle.Cuenta = ConfigurationManager.AppSettings("cuenta_perdida_x_diferencia_cambio")
                    Be_Detalle.DH = "D"
                    Be_Detalle.Importe_Soles = Format(importe_soles_d - importe_soles_h, "n")
                    Be_Detalle.Importe_Dolares = 0.0#
                End If
                Lista_Detalles.Add(Be_Detalle)
            End If
            ' The lines are attached after any balancing line, so the list order matches the
            ' Secuencia numbers.
            Entidad_Voucher.Detalles = Lista_Detalles
            ' When both currencies are off, the voucher is still returned with all its lines, and
            ' this message is the only signal. It shows h minus d in the voucher currency, so the
            ' figure can be negative. Asiento_Descuadrado is not assigned in any other case.
            If importe_soles_h <> importe_soles_d And importe_dolares_h <> importe_dolares_d Then
                If Entidad_Voucher.Codigo_Moneda = "01" Then
                    Entidad_Voucher.Asiento_Descuadrado = "El asiento se encuentra descuadrado por " & Entidad_Voucher.Moneda & " " & Format(importe_soles_h - importe_soles_d, "n")
                Else
                    Entidad_Voucher.Asiento_Descuadrado = "El asiento se encuentra descuadrado por " & Entidad_Voucher.Moneda & " " & Format(importe_dolares_h - importe_dolares_d, "n")
                End If
            End If
            Return Entidad_Voucher
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message; the
            ' original exception type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function
End Class
