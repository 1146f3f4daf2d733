' Runs three stored procedures that return indicator tables for a date range and returns the first
' result table of each. Every method builds the same exec text: the procedure name, the company id
' from the idempresa app setting, and the first eight characters of Definiciones.MiFecha for the
' start and end dates, each quoted. It then runs that text on a new SqlDatabase built from
' General.Conexion.
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Public Class Indicadores_DAO

	''' <summary>
	''' The result is the first table of the data set. Any further tables the procedure returns are
	''' dropped.
	''' </summary>
	Public Shared Function Indicador_Gerencial(Fecha_Inicio As Date, Fecha_Fin As Date) As DataTable

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase

        ' Only the first eight characters of the MiFecha text are passed, so anything past the
        ' eighth character never reaches the procedure.
        Consulta = "exec USP_CONSULTA_COMERCIAL_INDICADORES_GERENCIALES " & ConfigurationManager.AppSettings.Item("idempresa") & ",'" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Inicio), 8) & "','" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Fin), 8) & "'"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)

        Try
            ' CommandTimeout is in seconds, so this command may run far longer than the provider
            ' default before it times out.
            Comando.CommandTimeout = 100000000
            Return Base_de_Datos.ExecuteDataSet(Comando).Tables(0) 
        Catch ex As Exception
            ' Callers get a plain Exception with only the message. The original exception type,
            ' inner exception and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Same shape as Indicador_Gerencial with only the procedure name changed, so argument order
    ''' and date trimming must stay in step across all three methods.
    ''' </summary>
    Public Shared Function Indicador_Gerencial_Meta(Fecha_Inicio As Date, Fecha_Fin As Date) As DataTable

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase

        Consulta = "exec USP_CONSULTA_COMERCIAL_INDICADORES_GERENCIALES_POR_META " & ConfigurationManager.AppSettings.Item("idempresa") & ",'" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Inicio), 8) & "','" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Fin), 8) & "'"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)

        Try
            Comando.CommandTimeout = 100000000
            Return Base_de_Datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Third variant with the same company id and trimmed date arguments, calling the
    ''' per-transaction procedure.
    ''' </summary>
    Public Shared Function Indicador_Gerencial_Transaccion(Fecha_Inicio As Date, Fecha_Fin As Date) As DataTable

        Dim Comando As DbCommand
        Dim Consulta As String
        Dim Base_de_Datos As SqlDatabase

        Consulta = "exec USP_CONSULTA_COMERCIAL_INDICADORES_GERENCIALES_POR_TRANSACCIONES " & ConfigurationManager.AppSettings.Item("idempresa") & ",'" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Inicio), 8) & "','" & Microsoft.VisualBasic.Left(Definiciones.MiFecha(Fecha_Fin), 8) & "'"

        Base_de_Datos = New SqlDatabase(General.Conexion)
        Comando = Base_de_Datos.GetSqlStringCommand(Consulta)

        Try
            Comando.CommandTimeout = 100000000
            Return Base_de_Datos.ExecuteDataSet(Comando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
End Class
