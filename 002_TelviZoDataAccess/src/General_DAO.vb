Imports System.Data.Common
Imports System.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>Shared lookups: the module list, the automatic accounts of a year and electronic documents.</summary>
Public Class General_DAO

    ''' <summary>
    ''' The main modules of General.eModulo, those of the launcher's cards (20 to 31 and from
    ''' 5000): idmodulo, modulo (the name with underscores as spaces) and foto, the card image the
    ''' caller sets.
    ''' </summary>
    Public Shared Function Lista_CB_Modulos() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("idmodulo", GetType(Integer))
        dt.Columns.Add("modulo", GetType(String))
        dt.Columns.Add("foto", GetType(Image))
        For Each Modulo As General.eModulo In [Enum].GetValues(GetType(General.eModulo))
            If (Modulo >= 20 AndAlso Modulo <= 31) OrElse Modulo >= 5000 Then
                dt.Rows.Add(CInt(Modulo), Modulo.ToString.Replace("_", " "))
            End If
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>
    ''' Puts the automatic accounts of the company's chart of accounts for the year into the
    ''' cuenta_* settings the vouchers read. A setting whose account is not defined keeps its value.
    ''' </summary>
    Public Shared Sub ConfigurationManager_Cuenta_Automatica(ByVal Anio As Integer)
        ' idcuentaauto of cuenta_automatica (see Cuenta_Automatica_DAO) for each setting.
        Dim Claves As New Dictionary(Of Integer, String) From {
            {1, "cuenta_ft_x_pagar_mn"}, {2, "cuenta_ft_x_pagar_me"},
            {5, "cuenta_rh_x_pagar_mn"}, {6, "cuenta_rh_x_pagar_me"},
            {7, "cuenta_letra_x_pagar_mn"}, {8, "cuenta_letra_x_pagar_me"},
            {9, "cuenta_letra_x_cobrar_mn"}, {10, "cuenta_letra_x_cobrar_me"},
            {12, "cuenta_ft_x_cobrar_mn"}, {13, "cuenta_ft_x_cobrar_me"},
            {14, "cuenta_ganancia_x_diferencia_cambio"}, {15, "cuenta_perdida_x_diferencia_cambio"},
            {18, "cuenta_ft_x_pagar_exterior"},
            {25, "cuenta_retencion_igv_x_pagar_mn"}, {26, "cuenta_retencion_igv_x_pagar_me"}}
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT a.idcuentaauto,a.cuenta FROM plan_contable_cuenta_automatica a WITH (nolock) " &
                                                     "WHERE ISNULL(a.codigo_estado,'01')='01' AND a.idplancontable=(SELECT TOP 1 idplancontable FROM plan_contable_empresa_anio WITH (nolock) WHERE idempresa=@idempresa AND anio=@anio)")
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        db.AddInParameter(cmd, "@anio", DbType.Int32, Anio)
        Try
            cmd.CommandTimeout = 100000000
            For Each Fila As DataRow In db.ExecuteDataSet(cmd).Tables(0).Rows
                If Claves.ContainsKey(Fila("idcuentaauto")) Then
                    ConfigurationManager.AppSettings.Set(Claves(Fila("idcuentaauto")), Fila("cuenta"))
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>"S" when the document type has an active electronic series for the company, else "N".</summary>
    Public Shared Function EsDocumentoconFacturaElectronica(ByVal Codigo_Documento As String) As String
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT COUNT(*) FROM documentos_series WITH (nolock) WHERE codigo_documento=@codigo_documento " &
                                                     "AND idempresa=@idempresa AND flag_electronico='S' AND ISNULL(codigo_estado,'01')='01'")
        db.AddInParameter(cmd, "@codigo_documento", DbType.String, If(Codigo_Documento, ""))
        db.AddInParameter(cmd, "@idempresa", DbType.String, If(ConfigurationManager.AppSettings("idempresa"), ""))
        Try
            cmd.CommandTimeout = 100000000
            Return IIf(db.ExecuteScalar(cmd) > 0, "S", "N")
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
