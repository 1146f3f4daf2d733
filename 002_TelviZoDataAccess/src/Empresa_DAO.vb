Imports System.Configuration
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

''' <summary>
''' Companies (empresas): the list for the company combo and the data of one company, with its
''' electronic-invoice certificate when it is asked for.
''' </summary>
Public Class Empresa_DAO

    ''' <summary>
    ''' Active companies (state '01' or none) sorted by name, with the same columns as
    ''' UsuarioDAO.empresaPorUsuarios; a missing flag_default reads as 'N'.
    ''' </summary>
    Public Shared Function Lista_CB(ByVal Filtro As String) As DataTable
        Dim db As New SqlDatabase(General.Conexion)
        Dim sSQL As String = "SELECT idempresa,empresa,ISNULL(flag_default,'N') AS flag_default FROM empresas WITH (nolock) WHERE ISNULL(codigo_estado,'01')='01' "
        If Filtro <> "" Then sSQL = sSQL & "AND " & Filtro & " "
        sSQL = sSQL & "ORDER BY empresa"
        Dim cmd As DbCommand = db.GetSqlStringCommand(sSQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The company read from the head office ("conexion_central") when Flag_SC is True. The
    ''' certificate bytes are read only when Flag_Certificado is True; otherwise Certificado_pfx
    ''' stays Nothing. An unknown company comes back as a new Empresa_BE with no field set.
    ''' </summary>
    Public Shared Function Obtener(ByVal IdEmpresa As Integer, ByVal Flag_SC As Boolean, Optional ByVal Flag_Certificado As Boolean = False) As Empresa_BE
        Dim db As New SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim strSQL As String = "SELECT empresa,ruc,direccion,telefono,cabecera_reporte,idsucursal_fiscal,idsucursal_cd,RISunat,certificado_nombre,certificado_clave,direccion_fiscal1,direccion_fiscal2" &
                               IIf(Flag_Certificado, ",certificado_pfx", "") & " FROM empresas WITH (nolock) WHERE idempresa=@idempresa"
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@idempresa", DbType.Int32, IdEmpresa)
        Dim BE As New Empresa_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                While dr.Read
                    BE.Empresa = IIf(IsDBNull(dr("empresa")), "", dr("empresa"))
                    BE.RUC = IIf(IsDBNull(dr("ruc")), "", dr("ruc"))
                    BE.Direccion = IIf(IsDBNull(dr("direccion")), "", dr("direccion"))
                    BE.Telefono = IIf(IsDBNull(dr("telefono")), "", dr("telefono"))
                    BE.Cabecera_Reporte = IIf(IsDBNull(dr("cabecera_reporte")), "", dr("cabecera_reporte"))
                    BE.idsucursal_fiscal = IIf(IsDBNull(dr("idsucursal_fiscal")), 0, dr("idsucursal_fiscal"))
                    BE.idsucursal_cd = IIf(IsDBNull(dr("idsucursal_cd")), 0, dr("idsucursal_cd"))
                    BE.RISunat = IIf(IsDBNull(dr("RISunat")), "", dr("RISunat"))
                    BE.Certificado_Nombre = IIf(IsDBNull(dr("certificado_nombre")), "", dr("certificado_nombre"))
                    BE.Certificado_Clave = IIf(IsDBNull(dr("certificado_clave")), "", dr("certificado_clave"))
                    BE.DIRECCION_FISCAL1 = IIf(IsDBNull(dr("direccion_fiscal1")), "", dr("direccion_fiscal1"))
                    BE.DIRECCION_FISCAL2 = IIf(IsDBNull(dr("direccion_fiscal2")), "", dr("direccion_fiscal2"))
                    If Flag_Certificado AndAlso Not IsDBNull(dr("certificado_pfx")) Then BE.Certificado_pfx = dr("certificado_pfx")
                End While
            End Using
            Return BE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
