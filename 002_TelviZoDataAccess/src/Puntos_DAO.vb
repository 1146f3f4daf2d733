Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>Movements of the customers' loyalty points (puntos_movimiento) on their card (puntos_cabecera).</summary>
Public Class Puntos_DAO

    ''' <summary>
    ''' Records a points movement of the sale inside the caller's transaction. Signo 1 adds the
    ''' points earned, Porcentaje percent of the sale total; Signo -1 takes off the points the sale
    ''' used (BE.Puntos_consumidos).
    ''' </summary>
    Public Function nuevoMovimiento(ByVal BE As DocumentoVenta_BE, ByVal Signo As Integer, ByVal Porcentaje As Decimal, ByVal transaction As DbTransaction) As Boolean
        Dim db As New SqlDatabase(General.Conexion)
        Dim Puntos As Decimal = IIf(Signo = 1, Math.Round(BE.Importe_Total * Porcentaje / 100, 2), -CDec(BE.Puntos_consumidos))
        Dim cmd As DbCommand = db.GetSqlStringCommand("INSERT INTO puntos_movimiento (idpuntos,fecha,puntos,idtransaccion,idsucursal,idempresa,idpersona) " &
                                                     "SELECT (SELECT TOP 1 idpuntos FROM puntos_cabecera WHERE idpersona=@idpersona),GETDATE(),@puntos,@idtransaccion,@idsucursal,@idempresa,@idpersona")
        db.AddInParameter(cmd, "@idpersona", DbType.Int32, BE.Idpersona)
        db.AddInParameter(cmd, "@puntos", DbType.Decimal, Puntos)
        db.AddInParameter(cmd, "@idtransaccion", DbType.Int32, BE.Idtransaccion)
        db.AddInParameter(cmd, "@idsucursal", DbType.String, If(ConfigurationManager.AppSettings("idsucursal"), ""))
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteNonQuery(cmd, transaction) = 1
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
