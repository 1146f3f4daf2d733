' Reads the promotion campaigns whose codigo_estado is '01' from promocion_campania and returns
' them as one DataTable, using the shared connection from General.Conexion.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities


Public Class PromocionesCampanias_DAO
    Public Shared Function traerCampanias() As DataTable
        Dim db As SqlDatabase
        Dim dbcmd As DbCommand
        ' descripcion gets the discount appended at two decimals, so 'Verano' with 15 becomes
        ' 'Verano 15.00 %'; null flag_puntos and flag_dscto_preferencial come back as 'N'.
        Dim query As String = "SELECT idcampania," & _
                "descripcion=descripcion + ' ' + cast(CONVERT(Decimal(9,2), porc_descuento) as varchar) + ' %'," & _
                "fecha_inicio," & _
                "fecha_fin," & _
                "porc_descuento,tipo_aplicacion " & _
                ",flag_puntos=isnull(flag_puntos,'N') " & _
                ",flag_dscto_preferencial=isnull(flag_dscto_preferencial,'N') " & _
                ",flag_visible, flag_vale " & _
                "from promocion_campania with (nolock) " & _
                "where codigo_estado='01' "
        db = New SqlDatabase(General.Conexion)

        dbcmd = db.GetSqlStringCommand(query)
        Try
            ' CommandTimeout is in seconds, so the query may run a very long time before being
            ' aborted.
            dbcmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(dbcmd).Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
