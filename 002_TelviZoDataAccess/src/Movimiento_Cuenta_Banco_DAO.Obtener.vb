' Reads bank-account movements from the movimiento_cuenta_banco table, with every query limited to
' the company id read from the idempresa application setting. Obtener_Cabecera loads one movement,
' identified by bank code, account and movement number, into a Movimiento_Cuenta_Banco_BE and puts
' a default in place of each null column. Obtener_IdAuditoria returns only the audit id, and
' builds its WHERE clause from whichever filters the caller supplies. Both methods open a new
' SqlDatabase on General.Conexion for each call. Any failure is rethrown as a new Exception that
' carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Partial Public Class Movimiento_Cuenta_Banco_DAO

    ''' <summary>
    ''' Returns a filled entity when a row matches. Otherwise it returns a new entity with
    ''' Movimiento set to 0, so callers can test Movimiento = 0 to detect "not found".
    ''' </summary>
    Public Shared Function Obtener_Cabecera(Codigo_Banco As String, Cuenta_Banco As String, Movimiento As Integer) As Movimiento_Cuenta_Banco_BE
        Dim Cadena As String
        Cadena = "SELECT codigo_banco,cuenta_banco,movimiento,fecha,ingreso_egreso,descripcion,tipo_cambio,importe,codigo_documento," +
                                "documento,automatico,codigo_moneda,idpersona,tipo_persona,responsable,fecha_documento_caja," +
                                "idauditoria,idproyecto,idvoucher,flag_inicial,anticipo_regularizacion " +
                                "FROM movimiento_cuenta_banco " +
                                "WHERE idempresa=@idempresa " +
                                "AND codigo_banco=@codigo_banco " +
                                "AND cuenta_banco=@cuenta_banco " +
                                "AND movimiento=@movimiento "

        Dim Database1 As Database = New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Database1.GetSqlStringCommand(Cadena)
        Database1.AddInParameter(Comando, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        Database1.AddInParameter(Comando, "@codigo_banco", DbType.String, Codigo_Banco)
        Database1.AddInParameter(Comando, "@cuenta_banco", DbType.String, Cuenta_Banco)
        Database1.AddInParameter(Comando, "@movimiento", DbType.Int32, Movimiento)

        Dim oMovimiento_Cuenta_Banco_BE As New Movimiento_Cuenta_Banco_BE
        Try
            ' CommandTimeout is measured in seconds, so this value puts no practical limit on how
            ' long the query can run.
            Comando.CommandTimeout = 100000000
            Using Dr As DbDataReader = Database1.ExecuteReader(Comando)
                If Dr.HasRows Then
                    ' The key columns should select a single row. If several rows did match, each
                    ' one would overwrite the fields and the last row read would win.
                    While (Dr.Read)
                        oMovimiento_Cuenta_Banco_BE.Codigo_Banco = IIf(IsDBNull(Dr("codigo_banco")), "", Dr("codigo_banco"))
                        oMovimiento_Cuenta_Banco_BE.Cuenta_Banco = IIf(IsDBNull(Dr("cuenta_banco")), "", Dr("cuenta_banco"))
                        oMovimiento_Cuenta_Banco_BE.Movimiento = IIf(IsDBNull(Dr("movimiento")), 0, Dr("movimiento"))
                        oMovimiento_Cuenta_Banco_BE.Fecha = IIf(IsDBNull(Dr("fecha")), Nothing, Dr("fecha"))
                        ' Each column has its own null default: "I" here, "N" for the flag
                        ' columns, "01" for the currency code, 0 or "" elsewhere. A null column
                        ' therefore reads the same as a stored value equal to its default.
                        oMovimiento_Cuenta_Banco_BE.Ingreso_Egreso = IIf(IsDBNull(Dr("ingreso_egreso")), "I", Dr("ingreso_egreso"))
                        oMovimiento_Cuenta_Banco_BE.Descripcion = IIf(IsDBNull(Dr("descripcion")), "", Dr("descripcion"))
                        oMovimiento_Cuenta_Banco_BE.Tipo_Cambio = IIf(IsDBNull(Dr("tipo_cambio")), 0.0, Dr("tipo_cambio"))
                        oMovimiento_Cuenta_Banco_BE.Importe = IIf(IsDBNull(Dr("importe")), 0.0, Dr("importe"))
                        oMovimiento_Cuenta_Banco_BE.Codigo_Documento = IIf(IsDBNull(Dr("codigo_documento")), "", Dr("codigo_documento"))
                        oMovimiento_Cuenta_Banco_BE.Documento = IIf(IsDBNull(Dr("documento")), "", Dr("documento"))
                        oMovimiento_Cuenta_Banco_BE.Automatico = IIf(IsDBNull(Dr("automatico")), "N", Dr("automatico"))
                        oMovimiento_Cuenta_Banco_BE.Codigo_Moneda = IIf(IsDBNull(Dr("codigo_moneda")), "01", Dr("codigo_moneda"))
                        oMovimiento_Cuenta_Banco_BE.IdPersona = IIf(IsDBNull(Dr("idpersona")), 0, Dr("idpersona"))
                        oMovimiento_Cuenta_Banco_BE.Tipo_Persona = IIf(IsDBNull(Dr("tipo_persona")), 0, Dr("tipo_persona"))
                        oMovimiento_Cuenta_Banco_BE.Responsable = IIf(IsDBNull(Dr("responsable")), "", Dr("responsable"))
                        oMovimiento_Cuenta_Banco_BE.Fecha_Documento_Caja = IIf(IsDBNull(Dr("fecha_documento_caja")), Nothing, Dr("fecha_documento_caja"))
                        oMovimiento_Cuenta_Banco_BE.IdAuditoria = IIf(IsDBNull(Dr("idauditoria")), 0, Dr("idauditoria"))
                        oMovimiento_Cuenta_Banco_BE.IdProyecto = IIf(IsDBNull(Dr("idproyecto")), 0, Dr("idproyecto"))
                        oMovimiento_Cuenta_Banco_BE.IdVoucher = IIf(IsDBNull(Dr("idvoucher")), 0, Dr("idvoucher"))
                        oMovimiento_Cuenta_Banco_BE.Flag_Inicial = IIf(IsDBNull(Dr("flag_inicial")), "N", Dr("flag_inicial"))
                        oMovimiento_Cuenta_Banco_BE.Anticipo_regularizacion = IIf(IsDBNull(Dr("anticipo_regularizacion")), "N", Dr("anticipo_regularizacion"))
                    End While
                    Return oMovimiento_Cuenta_Banco_BE
                End If
            End Using
            ' This line is reached only when the reader returned no rows.
            oMovimiento_Cuenta_Banco_BE.Movimiento = 0
            Return oMovimiento_Cuenta_Banco_BE
        Catch ex As Exception
            ' Callers receive a plain Exception with the same message. The original exception is
            ' not attached as the inner exception.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Each filter is optional. An empty string, or a Movimiento of 0 or less, drops that
    ''' condition. For example, ("B1", "", 0) filters only by company and bank code, so many rows
    ''' may match and the value from the last row read is returned.
    ''' </summary>
    Public Shared Function Obtener_IdAuditoria(Codigo_Banco As String, Cuenta_Banco As String, Movimiento As Integer) As Integer
        Dim Cadena As String
        Cadena = "SELECT ISNULL(idauditoria,0) AS idauditoria FROM movimiento_cuenta_banco " +
                 "WHERE idempresa=@idempresa "
        If Codigo_Banco <> "" Then Cadena = Cadena & "AND codigo_banco=@codigo_banco "
        If Cuenta_Banco <> "" Then Cadena = Cadena & "AND cuenta_banco=@cuenta_banco "
        If Movimiento > 0 Then Cadena = Cadena & "AND movimiento=@movimiento "

        Dim Database As Database = New SqlDatabase(General.Conexion)
        Dim Comando As DbCommand = Database.GetSqlStringCommand(Cadena)
        Database.AddInParameter(Comando, "@idempresa", DbType.String, ConfigurationManager.AppSettings("idempresa"))
        ' These conditions must match the ones that append the SQL clauses. A clause added without
        ' its parameter would leave an undeclared variable in the command, and the query would
        ' fail.
        If Codigo_Banco <> "" Then Database.AddInParameter(Comando, "@codigo_banco", DbType.String, Codigo_Banco)
        If Cuenta_Banco <> "" Then Database.AddInParameter(Comando, "@cuenta_banco", DbType.String, Cuenta_Banco)
        If Movimiento > 0 Then Database.AddInParameter(Comando, "@movimiento", DbType.Int32, Movimiento)
        Dim Rpta As Integer
        Try
            Comando.CommandTimeout = 100000000
            Using Dr As DbDataReader = Database.ExecuteReader(Comando)
                If Dr.HasRows Then
                    While (Dr.Read)
                        ' ISNULL in the SELECT already turns a null audit id into 0, so this check
                        ' is a second guard against the same case.
                        Rpta = IIf(IsDBNull(Dr("idauditoria")), 0, Dr("idauditoria"))
                    End While
                    Return Rpta
                End If
            End Using
            ' When no row matches, the result is 0, the same value returned for a row whose audit
            ' id is null. Callers therefore cannot tell these two cases apart.
            Rpta = 0
            Return Rpta
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
