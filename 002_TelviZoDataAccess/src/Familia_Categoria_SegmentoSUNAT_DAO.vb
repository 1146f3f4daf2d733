' Reads and maintains the SUNAT family classification through shared functions, each building its
' own Enterprise Library SqlDatabase. Flag_SC selects the central connection string from app
' settings; otherwise General.Conexion is used. Listar_Todos merges category rows with rows from
' Familia_Linea_DAO and Familia_SubLinea_DAO into one three-level table keyed by dotted codes.
' Nuevo and Actualiza open a transaction, ensure an audit id through Auditoria_DAO and log a
' movement before their single-row write, committing only when exactly one row is affected. Every
' function rethrows failures as a plain Exception carrying only the original message.
Imports System.Data
Imports System.Data.SqlClient
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Configuration

Public Class Familia_Categoria_SegmentoSUNAT_DAO

    ''' <summary>
    ''' Returns a flat table whose rows have nivel 1, 2 or 3 and a dotted niveles path, so a caller
    ''' can rebuild the tree by matching familia_padre to familia_codigo. Flag_SC is passed on to
    ''' both nested listings.
    ''' </summary>
    Public Shared Function Listar_Todos(ByVal Flag_SC As Boolean) As DataTable
        Dim oDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        ' Level-1 rows come from the categories table. The blank and constant columns give the
        ' result the full schema that the level-2 and level-3 rows fill later, since NewRow builds
        ' rows from these columns.
        Dim strSQL As String = "SELECT codigo_categoria AS familia_codigo,categoria AS familia_descripcion,codigo_categoria,'' AS codigo_linea,'' AS codigo_sublinea,categoria,'' AS linea,'' AS sublinea,'' AS familia_padre,codigo_estado,codigo_categoria AS niveles,1 AS nivel,idauditoria,'' AS abreviado FROM FAMILIA_CATEGORIAS_SUNAT a With(Nolock) "
        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(strSQL)
        Dim dt_cabecera As New DataTable
        Dim dt_Segmentos As New DataTable
        Dim dt_Familia As New DataTable

        Try
            cmd.CommandTimeout = 100000000
            dt_cabecera = oDatabase.ExecuteDataSet(cmd).Tables(0)
            ' The nested listings get empty strings and Nothing as arguments. Every row they
            ' return is appended below. Each row must expose the columns read there, and the
            ' second listing also needs codigo_sublinea and sublinea.
            dt_Segmentos = Familia_Linea_DAO.Listar_Todos("", Nothing, Flag_SC)
            dt_Familia = Familia_SubLinea_DAO.Listar_Todos("", "", Flag_SC)

            For Each row As DataRow In dt_Segmentos.Rows
                Dim dr As DataRow = dt_cabecera.NewRow
                dr("familia_codigo") = (row("codigo_categoria") & "." & row("codigo_linea"))
                dr("familia_descripcion") = row("linea")
                dr("codigo_categoria") = row("codigo_categoria")
                dr("codigo_linea") = row("codigo_linea")
                dr("codigo_sublinea") = ""
                dr("categoria") = row("categoria")
                dr("linea") = row("linea")
                dr("sublinea") = ""
                dr("familia_padre") = (row("codigo_categoria")) 'Establecemos que la categoria anterior es la categoria padre
                dr("codigo_estado") = row("codigo_estado")
                dr("idauditoria") = row("idauditoria")
                dr("abreviado") = row("abreviado")
                dr("niveles") = (row("codigo_categoria") & "." & row("codigo_linea"))
                dr("nivel") = 2
                dt_cabecera.Rows.Add(dr)
            Next

            For Each row As DataRow In dt_Familia.Rows
                Dim dr As DataRow = dt_cabecera.NewRow
                dr("familia_codigo") = (row("codigo_categoria") & "." & row("codigo_linea") & "." & row("codigo_sublinea"))
                dr("familia_descripcion") = row("sublinea")
                dr("codigo_categoria") = row("codigo_categoria")
                dr("codigo_linea") = row("codigo_linea")
                dr("codigo_sublinea") = row("codigo_sublinea")
                dr("categoria") = row("categoria")
                dr("linea") = row("linea")
                dr("sublinea") = row("sublinea")
                dr("familia_padre") = (row("codigo_categoria") & "." & row("codigo_linea")) 'Establecemos que la subcategoria anterior es la subcategoria padre
                dr("codigo_estado") = row("codigo_estado")
                dr("idauditoria") = row("idauditoria")
                dr("abreviado") = row("abreviado")
                dr("niveles") = (row("codigo_categoria") & "." & row("codigo_linea") & "." & row("codigo_sublinea"))
                dr("nivel") = 3
                dt_cabecera.Rows.Add(dr)
            Next

            ' Marks the appended rows as unchanged, so the returned table carries no pending row
            ' state.
            dt_cabecera.AcceptChanges()

            Return dt_cabecera
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates a segment and returns its code, or an empty string when the audit step or the insert
    ''' does not succeed. With Cod_Def true the caller's Codigo_Segmento is used as is; otherwise
    ''' the next code is generated inside the same transaction.
    ''' </summary>
    Public Shared Function Nuevo(ByVal BE As Familia_SegmentoSUNAT_BE, ByVal Cod_Def As Boolean) As String
        Dim oDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Dim strCodigoLinea As String = ""
        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection
                cn.Open()

                Dim tx As System.Data.Common.DbTransaction
                tx = cn.BeginTransaction
                Try
                    ' An id of 0 means there is no audit record yet. It is created within the
                    ' transaction, so a rollback removes it together with the insert. BE is
                    ' updated in place, so the caller sees the new id.
                    If (BE.IdAuditoria = 0) Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_CATEGORIAS_SUNAT", tx)
                    End If
                    If (BE.IdAuditoria > 0) Then
                        ' The movement is logged before the insert. A false result skips the
                        ' insert and falls through to the rollback.
                        Dim codMov As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 1, BE.Segmento_SUNAT, tx)
                        If codMov = True Then
                            If Cod_Def = True Then
                                strCodigoLinea = BE.Codigo_Segmento
                            Else
                                ' UPDLOCK with HOLDLOCK keeps the read locked until the
                                ' transaction ends, so two concurrent calls cannot read the same
                                ' highest code. Casting to INT orders numerically, so 10 sorts
                                ' above 9.
                                strSQL = "SELECT TOP 1 CAST(codigo_segmento AS INT) AS codigo_segmento FROM FAMILIA_SEGMENTO_SUNAT WITH (UPDLOCK, HOLDLOCK) ORDER BY CAST(codigo_segmento AS INT) DESC"
                                Dim cmdSub As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(strSQL)
                                cmdSub.CommandTimeout = 100000000
                                Using drSub As System.Data.Common.DbDataReader = oDatabase.ExecuteReader(cmdSub, tx)
                                    If drSub.Read Then
                                        ' The next code is formatted with at least two digits: 7
                                        ' gives 08 and 123 gives 124. When the table is empty,
                                        ' numbering starts at 01.
                                        strCodigoLinea = (Val(drSub("codigo_segmento")) + 1).ToString("00")
                                    Else
                                        strCodigoLinea = "01"
                                    End If
                                End Using
                                cmdSub.Dispose()
                            End If
                            strSQL = "INSERT INTO FAMILIA_SEGMENTO_SUNAT (CODIGO_SEGMENTO,SEGMENTO_SUNAT,CODIGO_ESTADO,idauditoria) VALUES (@codigo_segmento,@segmento_sunat,@codigo_estado,@idauditoria)"

                            Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(strSQL)
                            oDatabase.AddInParameter(cmd, "@codigo_segmento", DbType.String, strCodigoLinea)
                            oDatabase.AddInParameter(cmd, "@segmento_sunat", DbType.String, BE.Segmento_SUNAT)
                            oDatabase.AddInParameter(cmd, "@codigo_estado", DbType.String, BE.Codigo_Estado)
                            oDatabase.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            cmd.CommandTimeout = 100000000
                            Dim NumFilasAfectadas As Boolean

                            NumFilasAfectadas = oDatabase.ExecuteNonQuery(cmd, tx) = 1

                            If NumFilasAfectadas = True Then
                                tx.Commit()
                                Return strCodigoLinea
                            End If
                        End If
                    End If
                    ' Reached when the audit id is not positive, the movement is not logged, or
                    ' the insert affects a count other than one. The whole transaction is undone.
                    tx.Rollback()
                    Return ""
                Catch ex As Exception
                    ' Rolls back before rethrowing, so neither the audit rows nor the insert
                    ' persist after an error.
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one category by code. When nothing matches, an entity with Codigo_Segmento set to
    ''' an empty string is returned instead of Nothing, so callers test that field.
    ''' </summary>
    Public Shared Function Obtener(ByVal Codigo_Categoria As String, ByVal Flag_SC As Boolean) As Familia_SegmentoSUNAT_BE
        Dim oDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(IIf(Flag_SC, ConfigurationManager.AppSettings("conexion_central"), General.Conexion))
        Dim strSQL As String = "SELECT codigo_categoria,categoria_sunat,codigo_estado,idauditoria FROM FAMILIA_CATEGORIAS_SUNAT a With(Nolock) WHERE codigo_categoria=@codigo_categoria"
        Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(strSQL)
        oDatabase.AddInParameter(cmd, "@codigo_categoria", DbType.String, Codigo_Categoria)
        Dim BE As New Familia_SegmentoSUNAT_BE

        Try
            cmd.CommandTimeout = 100000000
            Using dr As System.Data.Common.DbDataReader = oDatabase.ExecuteReader(cmd)
                If dr.HasRows Then
                    While dr.Read
                        ' Null columns fall back to empty text, state 01 and audit id 0. If
                        ' several rows match, the values of the last row read remain.
                        BE.Codigo_Segmento = IIf(IsDBNull(dr("codigo_categoria")) = True, "", dr("codigo_categoria"))
                        BE.Segmento_SUNAT = IIf(IsDBNull(dr("categoria_sunat")) = True, "", dr("categoria_sunat"))
                        BE.Codigo_Estado = IIf(IsDBNull(dr("codigo_estado")) = True, "01", dr("codigo_estado"))
                        BE.IdAuditoria = IIf(IsDBNull(dr("idauditoria")) = True, 0, dr("idauditoria"))
                    End While

                    Return BE
                End If
            End Using

            BE.Codigo_Segmento = ""
            Return BE

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the category named by BE.Codigo_Segmento, writing Segmento_SUNAT into its categoria
    ''' column. Returns True only when exactly one row changed and the transaction committed.
    ''' </summary>
    Public Shared Function Actualiza(ByVal BE As Familia_SegmentoSUNAT_BE) As Boolean
        Dim oDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Try
            Using cn As System.Data.Common.DbConnection = oDatabase.CreateConnection
                cn.Open()

                Dim tx As System.Data.Common.DbTransaction
                tx = cn.BeginTransaction
                Try
                    If (BE.IdAuditoria = 0) Then
                        BE.IdAuditoria = Auditoria_DAO.Nuevo("M_FAMILIA_CATEGORIAS_SUNAT", tx)
                    End If
                    If (BE.IdAuditoria > 0) Then
                        ' Uses the same audit sequence as Nuevo, but passes a different movement
                        ' number and the segment code instead of its description.
                        Dim codMov As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, 2, BE.Codigo_Segmento, tx)
                        If codMov = True Then
                            strSQL = "UPDATE FAMILIA_CATEGORIAS_SUNAT" + _
                                        " SET categoria=@categoria" & _
                                        ",codigo_estado=@codigo_estado" & _
                                        ",idauditoria=@idauditoria" & _
                                        " WHERE codigo_categoria=@codigo_categoria"

                            Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(strSQL)
                            oDatabase.AddInParameter(cmd, "@categoria", DbType.String, BE.Segmento_SUNAT)
                            oDatabase.AddInParameter(cmd, "@codigo_estado", DbType.String, BE.Codigo_Estado)
                            oDatabase.AddInParameter(cmd, "@idauditoria", DbType.Int32, BE.IdAuditoria)
                            oDatabase.AddInParameter(cmd, "@codigo_categoria", DbType.String, BE.Codigo_Segmento)
                            cmd.CommandTimeout = 100000000
                            Dim NumFilasAfectadas As Boolean

                            NumFilasAfectadas = oDatabase.ExecuteNonQuery(cmd, tx) = 1

                            If NumFilasAfectadas = True Then
                                tx.Commit()
                                Return True
                            End If
                        End If
                    End If
                    tx.Rollback()
                    Return False
                Catch ex As Exception
                    tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a segment without a transaction or audit step. Returns False when the delete matches
    ''' no row or more than one row.
    ''' </summary>
    Public Shared Function Elimina(ByVal Codigo_Segmento As String) As Boolean
        Dim oDatabase As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(General.Conexion)
        Dim strSQL As String = ""
        Try
            strSQL = "DELETE FROM FAMILIA_SEGMENTO_SUNAT WHERE codigo_segmento=@codigo_segmento"

            Dim cmd As System.Data.Common.DbCommand = oDatabase.GetSqlStringCommand(strSQL)
            oDatabase.AddInParameter(cmd, "@codigo_segmento", DbType.String, Codigo_Segmento)
            cmd.CommandTimeout = 100000000
            Dim NumFilasAfectadas As Boolean

            NumFilasAfectadas = oDatabase.ExecuteNonQuery(cmd) = 1

            Return NumFilasAfectadas

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
