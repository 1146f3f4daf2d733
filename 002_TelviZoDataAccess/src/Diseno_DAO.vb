Imports System.Configuration
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
''' <summary>
''' Maintains design records in m_disenos, keyed by codigo_diseno, with list, count, insert, read,
''' update and combo-list operations. Each shared method opens its own SqlDatabase on
''' General.Conexion, so the methods share no state. Nuevo inserts the code the caller gives, so a
''' caller can use Contar_Registro first to check whether that code exists. No query here filters by
''' company, unlike the cash-account class. Errors reach the caller as a new Exception that holds
''' only the original message.
''' </summary>
Public Class Diseno_DAO

#Region "ListarTodos"
    Public Shared Function Listar_Todos() As DataTable
        ' Returns every design, active or not, in no particular order. Lista_CB is the filtered
        ' and sorted version.
        Dim SQL As String = "SELECT codigo_diseno,diseno,codigo_estado FROM m_disenos"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Contar"
    ''' <summary>
    ''' Returns how many rows have the code, so 0 means the code is free and 1 or more means it is
    ''' taken. A Nothing argument is searched as an empty string.
    ''' </summary>
    Public Shared Function Contar_Registro(Codigo_Diseno As String) As Integer
        Dim SQL As String = "SELECT COUNT(codigo_diseno) FROM m_disenos WHERE codigo_diseno=@codigo_diseno"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(cmd, "@codigo_diseno", DbType.String, If(Codigo_Diseno, ""))
        Dim cantidad As Integer
        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object, and VB converts the COUNT result to Integer
            ' implicitly.
            cantidad = db.ExecuteScalar(cmd)
            Return cantidad
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Nuevo"
    ''' <summary>
    ''' The code comes from BE, unlike Cuenta_Banco_POS_DAO.Nuevo, which computes it. This method
    ''' does not check for an existing code before inserting. Nothing values become empty strings,
    ''' and the audit columns get the current time, the usuario_id setting and the machine.
    ''' </summary>
    Public Shared Function Nuevo(BE As Diseno_BE) As Boolean
        Dim SQL As String = "INSERT INTO m_disenos " & _
                    "(codigo_diseno,diseno,codigo_estado,fecha_creacion,usuario_creacion,maquina_creacion) " & _
                    "VALUES (@codigo_diseno,@diseno,@codigo_estado,'" & Definiciones.MiFecha(Now) & "','" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "','" & Definiciones.Maquina & "')"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(cmd, "@codigo_diseno", DbType.String, If(BE.Codigo_Diseno, ""))
        db.AddInParameter(cmd, "@diseno", DbType.String, If(BE.Diseno, ""))
        db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        Dim retorno As Integer
        Try
            cmd.CommandTimeout = 100000000
            'Ejecutamos la consulta
            retorno = db.ExecuteNonQuery(cmd)
            ' Only exactly one inserted row counts as success.
            If (retorno = 1) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Obtener"
    ''' <summary>
    ''' Never returns Nothing. When no row matches, Codigo_Diseno is set to an empty string, which
    ''' marks the absence.
    ''' </summary>
    Public Shared Function Obtener(Codigo_Diseno As String) As Diseno_BE
        Dim SQL As String = "SELECT codigo_diseno,diseno,codigo_estado FROM m_disenos WHERE codigo_diseno=@codigo_diseno"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(cmd, "@codigo_diseno", DbType.String, If(Codigo_Diseno, ""))
        Dim diseno As New Diseno_BE
        Try
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        diseno.Codigo_Diseno = IIf(IsDBNull(dr("codigo_diseno")), "", dr("codigo_diseno"))
                        diseno.Diseno = IIf(IsDBNull(dr("diseno")), "", dr("diseno"))
                        ' A NULL state is read as '01', the state that Lista_CB lists, while NULL
                        ' text columns become empty strings.
                        diseno.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")), "01", dr("codigo_estado"))
                    End While
                    Return diseno
                End If
            End Using
            diseno.Codigo_Diseno = ""
            Return diseno
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Actualizar"
    ''' <summary>
    ''' codigo_diseno only selects the row and is never changed. Returns False when no row has that
    ''' code. The creation audit columns are left as they were.
    ''' </summary>
    Public Shared Function Actualiza(BE As Diseno_BE) As Boolean
        Dim SQL As String = "UPDATE m_disenos SET diseno=@diseno,codigo_estado=@codigo_estado,fecha_actualiza='" & Definiciones.MiFecha(Now) & "',usuario_actualiza='" & System.Configuration.ConfigurationManager.AppSettings("usuario_id") & "',maquina_actualiza='" & Definiciones.Maquina & "' WHERE codigo_diseno=@codigo_diseno"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        db.AddInParameter(cmd, "@diseno", DbType.String, If(BE.Diseno, ""))
        db.AddInParameter(cmd, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
        db.AddInParameter(cmd, "@codigo_diseno", DbType.String, If(BE.Codigo_Diseno, ""))
        Dim retorno As Integer
        Try
            cmd.CommandTimeout = 100000000
            'Ejecutamos la consulta
            retorno = db.ExecuteNonQuery(cmd)
            If (retorno = 1) Then
                Return True 'Retornamos True si se actualizo el registro
            Else
                Return False 'Retornamos falso si no se actualizo el registro
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#Region "Combo"
    Public Shared Function Lista_CB()
        ' Lists only designs in state '01', sorted by name, with just the code and text columns a
        ' combo needs. The value is a DataTable, although the declaration types it as Object.
        Dim SQL As String = "SELECT codigo_diseno,diseno FROM m_disenos WHERE codigo_estado='" & "01" & "' ORDER BY diseno"
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(SQL)
        Try
            cmd.CommandTimeout = 100000000
            Return db.ExecuteDataSet(cmd).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region
End Class
