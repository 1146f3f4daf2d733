' Reads, updates and creates the purchasing-parameters row in compras_parametros for the company
' named by the idempresa app setting. Obtener maps that row into a ParametrosCompras_BE and puts
' defaults in place of database nulls. Actualiza writes the same seventeen columns back inside a
' transaction. nuevo inserts a row that has only an id and the company key. Each call builds its
' own SqlDatabase from General.Conexion(), and the three methods share only the company key.
' Actualiza therefore changes nothing until a row for that company exists, and nuevo is the method
' that creates one.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Runtime.Serialization.Json
Imports System.Web.Script
Imports System
Imports TelviZo.BusinessEntities
Imports System.Configuration

''' <summary>
''' All members are Shared and keep no state between calls, so they can be called in any order.
''' </summary>
Public Class ParametrosCompras_DAO
    ''' <summary>
    ''' Returns Nothing when the company has no row. If several rows match, each Read overwrites the
    ''' fields of the same oBE, so the last row read wins.
    ''' </summary>
    Public Shared Function Obtener() As ParametrosCompras_BE
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String
        Dim dcParams As System.Data.Common.DbCommand
        Dim oBE As ParametrosCompras_BE
        ' idTipo_Costeo_importacion is already turned into 1 by isnull in SQL, so its IsDBNull
        ' check below never sees a null. with(nolock) reads without waiting on other sessions'
        ' locks, so it can return uncommitted changes.
        sql = "select  flag_verdetalleSC " & _
                  ",flag_verdetalleOC " & _
                  ",flag_verdetalleAP " & _
                  ",flag_cuentacontablesc " & _
                  ",flag_cuentacontableoc " & _
                  ",flag_proyectosc " & _
                  ",flag_proyectooc " & _
                  ",idempresa_aprobacion " & _
                  ",idgestor " & _
                  ",ruta_gestor " & _
                  ",flag_partidaOC " & _
                  ",flag_partidaSC " & _
                  ",flag_atiende_oc_completo " & _
                  ",dias_vencimiento_local" & _
                  ",dias_vencimiento_exterior " & _
                  ",flag_requiere_ccproveedor, " & _
                  "isnull(idTipo_Costeo_importacion,1) as  idTipo_Costeo_importacion " & _
                  "from compras_parametros with(nolock) " & _
                  "WHERE idempresa=@500"
        dcParams = db.GetSqlStringCommand(sql)
        dcParams.Parameters.Add(New SqlParameter("@500", SqlDbType.VarChar))
        ' A missing setting is sent as an empty string rather than Nothing, so the parameter
        ' always has a value when the query runs.
        dcParams.Parameters("@500").Value = If(configurationmanager.appsettings("idempresa"), "")
        oBE = New ParametrosCompras_BE
        Try
            dcParams.CommandTimeout = 100000000
            Using dr = db.ExecuteReader(dcParams)
                If dr.HasRows Then
                    While dr.Read

                        ' Each value reaches a typed property through implicit conversion from
                        ' Object. Text flags default to "N", the two ids to 1, the day counts to 0
                        ' and ruta_gestor to an empty string. IIf evaluates both branches, which
                        ' does no harm here because reading a column twice has no side effect.
                        oBE.Flag_verDetalleSC = IIf(IsDBNull(dr("flag_verdetalleSC")), "N", dr("flag_verdetalleSC"))
                        oBE.Flag_verDetalleOC = IIf(IsDBNull(dr("flag_verdetalleOC")), "N", dr("flag_verdetalleOC"))
                        oBE.Flag_verDetalleAP = IIf(IsDBNull(dr("flag_verdetalleAP")), "N", dr("flag_verdetalleAP"))
                        oBE.Flag_cuentaContableSC = IIf(IsDBNull(dr("flag_cuentacontablesc")), "N", dr("flag_cuentacontablesc"))
                        oBE.Flag_cuentaContableOC = IIf(IsDBNull(dr("flag_cuentacontableoc")), "N", dr("flag_cuentacontableoc"))
                        oBE.Flag_proyectoSC = IIf(IsDBNull(dr("flag_proyectosc")), "N", dr("flag_proyectosc"))
                        oBE.Flag_proyectoOC = IIf(IsDBNull(dr("flag_proyectooc")), "N", dr("flag_proyectooc"))
                        oBE.Idempresa_aprobacion = IIf(IsDBNull(dr("idempresa_aprobacion")), 1, dr("idempresa_aprobacion"))
                        oBE.Idgestor = IIf(IsDBNull(dr("idgestor")), 1, dr("idgestor"))
                        oBE.Ruta_gestor = IIf(IsDBNull(dr("ruta_gestor")), "", dr("ruta_gestor"))
                        oBE.Flag_partidaOC = IIf(IsDBNull(dr("flag_partidaOC")), "N", dr("flag_partidaOC"))
                        oBE.Flag_partidaSC = IIf(IsDBNull(dr("flag_partidaSC")), "N", dr("flag_partidaSC"))
                        oBE.flag_atiende_oc_completo = IIf(IsDBNull(dr("flag_atiende_oc_completo")), "N", dr("flag_atiende_oc_completo"))
                        oBE.dias_vencimiento_local = IIf(IsDBNull(dr("dias_vencimiento_local")), 0, dr("dias_vencimiento_local"))
                        oBE.dias_vencimiento_exterior = IIf(IsDBNull(dr("dias_vencimiento_exterior")), 0, dr("dias_vencimiento_exterior"))
                        ' Unlike the other flags, this one defaults to the number 0 rather than
                        ' "N".
                        oBE.Flag_requiere_ccproveedor = IIf(IsDBNull(dr("flag_requiere_ccproveedor")), 0, dr("flag_requiere_ccproveedor"))
                        oBE.idTipo_Costeo_importacion = IIf(IsDBNull(dr("idTipo_Costeo_importacion")), 1, dr("idTipo_Costeo_importacion"))


                    End While
                Else
                    ' An empty result is reported as Nothing rather than as a default-filled
                    ' entity, so callers must test for Nothing before reading fields.
                    oBE = Nothing
                End If
            End Using
        Catch ex As Exception
            ' Only the message is carried into the new exception; the original type and stack
            ' trace are not kept.
            Throw New Exception(ex.Message)
        End Try

        Return oBE
    End Function

    ''' <summary>
    ''' Returns True only when exactly one row is updated and committed. Zero rows (no row for the
    ''' company) or more than one row roll back and return False. A database error rolls back and is
    ''' rethrown as a plain Exception.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As ParametrosCompras_BE) As Boolean
        Dim db As New SqlDatabase(General.Conexion())
        Dim sql As String
        Dim dcParams As System.Data.Common.DbCommand

        ' Parameter names run from @2 to @18, with @500 for the company key. SqlClient binds them
        ' by name, so the order of the Add calls below does not have to follow the SET list.
        sql = "update compras_parametros set  " &
            "flag_verdetalleSC=@2," &
            "flag_verdetalleOC=@3," &
            "flag_cuentacontablesc=@4," &
            "flag_cuentacontableoc=@5 ," &
            "flag_proyectosc=@6 ," &
            "flag_proyectooc=@7 ," &
            "idempresa_aprobacion=@8 ," &
            "idgestor=@9 ," &
            "ruta_gestor=@10 ," &
            "flag_verdetalleAP=@11 ," &
            "flag_partidaOC=@12 ," &
            "flag_partidaSC=@13 ," &
            "flag_atiende_oc_completo=@14 ," &
            "flag_requiere_ccproveedor=@15  " &
            ",idTipo_Costeo_importacion=@16  " &
            ",dias_vencimiento_local=@17 " &
            ",dias_vencimiento_exterior=@18 " &
            "where idempresa=@500 "

        dcParams = db.GetSqlStringCommand(sql)
        dcParams.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
        dcParams.Parameters("@2").Value = BE.Flag_verDetalleSC

        dcParams.Parameters.Add(New SqlParameter("@3", SqlDbType.VarChar))
        dcParams.Parameters("@3").Value = BE.Flag_verDetalleOC

        dcParams.Parameters.Add(New SqlParameter("@4", SqlDbType.VarChar))
        dcParams.Parameters("@4").Value = BE.Flag_cuentaContableSC

        dcParams.Parameters.Add(New SqlParameter("@5", SqlDbType.VarChar))
        dcParams.Parameters("@5").Value = BE.Flag_cuentaContableOC

        dcParams.Parameters.Add(New SqlParameter("@6", SqlDbType.VarChar))
        dcParams.Parameters("@6").Value = BE.Flag_proyectoSC

        dcParams.Parameters.Add(New SqlParameter("@7", SqlDbType.VarChar))
        dcParams.Parameters("@7").Value = BE.Flag_proyectoOC

        ' @8 is the only parameter typed Int. The others, including ids and day counts, go as
        ' VarChar and rely on SQL Server's implicit conversion to each column's type.
        dcParams.Parameters.Add(New SqlParameter("@8", SqlDbType.Int))
        dcParams.Parameters("@8").Value = BE.Idempresa_aprobacion

        dcParams.Parameters.Add(New SqlParameter("@9", SqlDbType.VarChar))
        dcParams.Parameters("@9").Value = BE.Idgestor

        dcParams.Parameters.Add(New SqlParameter("@10", SqlDbType.VarChar))
        dcParams.Parameters("@10").Value = BE.Ruta_gestor

        dcParams.Parameters.Add(New SqlParameter("@11", SqlDbType.VarChar))
        dcParams.Parameters("@11").Value = BE.Flag_verDetalleAP

        dcParams.Parameters.Add(New SqlParameter("@12", SqlDbType.VarChar))
        dcParams.Parameters("@12").Value = BE.Flag_partidaOC

        dcParams.Parameters.Add(New SqlParameter("@13", SqlDbType.VarChar))
        dcParams.Parameters("@13").Value = BE.Flag_partidaSC

        dcParams.Parameters.Add(New SqlParameter("@14", SqlDbType.VarChar))
        dcParams.Parameters("@14").Value = BE.flag_atiende_oc_completo

        dcParams.Parameters.Add(New SqlParameter("@15", SqlDbType.VarChar))
        dcParams.Parameters("@15").Value = BE.Flag_requiere_ccproveedor

        dcParams.Parameters.Add(New SqlParameter("@16", SqlDbType.VarChar))
        dcParams.Parameters("@16").Value = BE.idTipo_Costeo_importacion

        dcParams.Parameters.Add(New SqlParameter("@17", SqlDbType.VarChar))
        dcParams.Parameters("@17").Value = BE.dias_vencimiento_local

        dcParams.Parameters.Add(New SqlParameter("@18", SqlDbType.VarChar))
        dcParams.Parameters("@18").Value = BE.dias_vencimiento_exterior


        dcParams.Parameters.Add(New SqlParameter("@500", SqlDbType.VarChar))
        ' Unlike Obtener, a missing setting is passed through here without being replaced by an
        ' empty string.
        dcParams.Parameters("@500").Value = configurationmanager.appsettings("idempresa")

        Try
            Using oDbConnection As System.Data.Common.DbConnection = db.CreateConnection()
                oDbConnection.Open()
                ' The command runs on this explicit transaction so that the row count can decide
                ' between Commit and Rollback.
                Dim oDbTransaction As System.Data.Common.DbTransaction = oDbConnection.BeginTransaction()
                Try
                    dcParams.CommandTimeout = 100000000
                    ' For example, if two rows carry the company key, the update reports 2, the
                    ' transaction rolls back and neither row keeps the change.
                    If db.ExecuteNonQuery(dcParams, oDbTransaction) = 1 Then
                        oDbTransaction.Commit()
                        Return True
                    Else
                        oDbTransaction.Rollback()
                        Return False
                    End If
                Catch ex As Exception
                    oDbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This also catches the exception rethrown by the inner handler and wraps its message
            ' once more.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a compras_parametros row that sets only idparametro and the configured idempresa,
    ''' leaving every other column to the table's defaults. Obtener then maps any nulls to its
    ''' fallback values. Returns True only when one row is inserted and committed.
    ''' </summary>
    Public Shared Function nuevo() As Boolean
        Dim _rpta As Boolean = False
        Dim _id As Integer
        Try

            Dim db As New SqlDatabase(General.Conexion())
            Dim sql As String
            Dim dcParams As System.Data.Common.DbCommand

            ' Reads the highest idparametro. _id becomes that value plus one, or 1 when the table
            ' is empty or the value is null.
            sql = "select top 1 idparametro from compras_parametros order by idparametro desc"
            dcParams = db.GetSqlStringCommand(sql)
            dcParams.CommandTimeout = 100000000
            Using dr = db.ExecuteReader(dcParams)
                If dr.HasRows Then
                    While dr.Read
                        _id = IIf(IsDBNull(dr("idparametro")), 1, dr("idparametro") + 1)
                    End While
                Else
                    _id = 1
                End If
            End Using
            dcParams.Dispose()

            ' The id actually stored is computed inside the statement as max(idparametro)+1.
            ' updlock and holdlock keep the range locked until the transaction ends, so two
            ' concurrent inserts cannot read the same maximum. For example, with ids 1 to 7
            ' present the new row gets 8, and on an empty table isnull gives 0+1 = 1.
            sql = "insert into compras_parametros (idparametro,idempresa) " &
                "select isnull(max(idparametro),0)+1, @2 from compras_parametros with (updlock, holdlock) "
            dcParams = db.GetSqlStringCommand(sql)
            dcParams.Parameters.Add(New SqlParameter("@1", SqlDbType.VarChar))
            dcParams.Parameters("@1").Value = _id

            dcParams.Parameters.Add(New SqlParameter("@2", SqlDbType.VarChar))
            dcParams.Parameters("@2").Value = configurationmanager.appsettings("idempresa")

            Using oDbConnection As System.Data.Common.DbConnection = db.CreateConnection()

                oDbConnection.Open()
                Dim oDbTransaction As System.Data.Common.DbTransaction = oDbConnection.BeginTransaction()

                Try
                    dcParams.CommandTimeout = 100000000
                    ' _rpta stays False unless exactly one row is inserted and the commit
                    ' succeeds.
                    If db.ExecuteNonQuery(dcParams, oDbTransaction) = 1 Then
                        oDbTransaction.Commit()
                        _rpta = True
                    Else
                        oDbTransaction.Rollback()
                    End If
                Catch ex As Exception
                    oDbTransaction.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try
        Return _rpta
    End Function


End Class
