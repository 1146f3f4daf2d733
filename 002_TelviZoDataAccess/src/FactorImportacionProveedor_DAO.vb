Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Globalization
''' <summary>
''' Inserts, updates, lists, reads and soft-deletes rows of m_factor_importacion_proveedor. Each
''' write opens its own connection and transaction and gets an audit id from Auditoria_DAO.Nuevo
''' when it has none. It then records an audit movement in the same transaction (1 for insert, 2 for
''' update, 5 for annul), runs its statement, and commits only when exactly one row changed. Reads
''' use no transaction and query with (nolock). No state is kept between calls: every method builds
''' a new SqlDatabase from General.Conexion, and every error is rethrown as a new Exception that
''' carries only the original message.
''' </summary>
Public Class FactorImportacionProveedor_DAO
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    '//***** Nuevo Registro en la tabla *****
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function nuevo(ByVal BE As FactorImportacionProveedor_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        ' estado stays False when the audit id is not positive or the movement call fails; in that
        ' case nothing is committed, and the open transaction ends uncommitted when the Using
        ' block closes the connection.
        Dim estado As Boolean
        Dim filas As Integer
        Dim strSql As String = ""
        Try ''abre el try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                Dim transaccion As DbTransaction = connection.BeginTransaction()
                Dim command As DbCommand
                Try
                    '// creamos el encabezado
                    BE.idauditoria = 0
                    ' The line above forces idauditoria to 0, so this condition always holds and
                    ' an insert always gets a fresh audit header, whatever id the caller set.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("M_FACTOR_IMPORTACION_PROVEEDOR", transaccion)
                    If BE.idauditoria > 0 Then
                        ' The third argument is omitted and takes its default; if this returns
                        ' False, no insert is attempted.
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 1, , transaccion) Then
                            'hacemos los insert            
                            strSql = ""
                            ' Decimals are formatted with InvariantCulture so the separator is
                            ' always a period, e.g. 1.25 becomes "1.25" rather than "1,25", which
                            ' SQL would read as two values. The factor column receives
                            ' factorChico, the same value as factorchico, and idauditoria is
                            ' written as a quoted literal.
                            strSql = "insert into m_factor_importacion_proveedor (idPersona, idTipo_Embarque, idpuerto, factor, idauditoria, codigo_estado, chico,grande,estandar,factorchico,factorgrande,factorestandar, mayorigual) values(" & BE.idPersona & "," & BE.idTipo_Embarque & "," & BE.idpuerto & "," & Convert.ToString(BE.factorChico, CultureInfo.InvariantCulture) & ",'" & BE.idauditoria & "',@codigo_estado,@chico,@grande,@estandar," & Convert.ToString(BE.factorChico, CultureInfo.InvariantCulture) & "," & Convert.ToString(BE.factorGrande, CultureInfo.InvariantCulture) & "," & Convert.ToString(BE.factorEstandar, CultureInfo.InvariantCulture) & "," & BE.MayorIgual & ");"

                            command = db.GetSqlStringCommand(strSql)
                            ' If(x, "") turns Nothing into an empty string, so a missing flag is
                            ' stored as '' rather than NULL on insert.
                            db.AddInParameter(command, "@codigo_estado", DbType.String, If(BE.codigo_estado, ""))
                            db.AddInParameter(command, "@chico", DbType.String, If(BE.chico, ""))
                            db.AddInParameter(command, "@grande", DbType.String, If(BE.grande, ""))
                            db.AddInParameter(command, "@estandar", DbType.String, If(BE.estandar, ""))
                            ' CommandTimeout is in seconds, so this value leaves the statement
                            ' effectively without a time limit.
                            command.CommandTimeout = 100000000
                            filas = db.ExecuteNonQuery(command, transaccion)
                            ' Exactly one affected row is the only case that commits; any other
                            ' count rolls back and returns False.
                            If filas = 1 Then
                                ''confirmamos la grabación
                                transaccion.Commit()
                                estado = True
                            Else
                                ''revertimos la grabación
                                estado = False
                                transaccion.Rollback()
                            End If

                        End If

                    End If
                Catch ex As Exception
                    estado = False
                    ' Rollback runs before rethrowing, so a failed audit call or insert leaves
                    ' neither audit records nor a row; only the message survives, not the
                    ' exception type or stack trace.
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This also catches failures to open the connection and wraps the message a second
            ' time.
            Throw New Exception(ex.Message)
        End Try
        Return estado
    End Function
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    '//***** Actualiza un Registro en base a su ID *****
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function actualizar(ByVal BE As FactorImportacionProveedor_BE) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim strSql As String = ""
        Dim filas As Integer

        Try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                Dim transaccion As DbTransaction = connection.BeginTransaction()
                Try
                    Dim command As DbCommand
                    ' Unlike nuevo, a nonzero audit id from the caller is reused here; a new audit
                    ' header is created only when it is 0.
                    If BE.idauditoria = 0 Then BE.idauditoria = Auditoria_DAO.Nuevo("M_FACTOR_IMPORTACION_PROVEEDOR", transaccion)

                    ' If the audit id is not positive or the movement fails, execution reaches End
                    ' Function without a Return, so the Boolean default False comes back and
                    ' nothing is committed.
                    If BE.idauditoria > 0 Then
                        If Auditoria_DAO.Nuevo_Movimientos(BE.idauditoria, 2, , transaccion) Then
                            'hacemos el update
                            strSql = "update m_factor_importacion_proveedor set idPersona='" & BE.idPersona & "'" & _
                            ",idTipo_Embarque='" & BE.idTipo_Embarque & "'" & _
                            ",idpuerto=" & IIf(BE.idpuerto = 0, "NULL", BE.idpuerto) & "" & _
                            ",factorChico=" & Convert.ToString(BE.factorChico, CultureInfo.InvariantCulture) & "" & _
                            ",factorGrande=" & Convert.ToString(BE.factorGrande, CultureInfo.InvariantCulture) & "" & _
                            ",factorEstandar=" & Convert.ToString(BE.factorEstandar, CultureInfo.InvariantCulture) & "" & _
                            ",idauditoria='" & BE.idauditoria & "' " & _
                            ",chico=" & IIf(BE.chico = Nothing, "NULL", "@chico") & " " & _
                            ",grande=" & IIf(BE.grande = Nothing, "NULL", "@grande") & " " & _
                            ",mayorigual=" & IIf(BE.MayorIgual = 0, "NULL", BE.MayorIgual) & " " & _
                            ",estandar=" & IIf(BE.estandar = Nothing, "NULL", "@estandar") & " " & _
                            "where idFactor_Importacion_Proveedor='" & BE.idFactor_Importacion_Proveedor & "' "

                            ' In the built text, idpuerto 0 and MayorIgual 0 become NULL. In VB an
                            ' empty string equals Nothing, so chico "" gives "chico=NULL" while
                            ' "S" gives "chico=@chico". factor and codigo_estado are not touched
                            ' by this update.
                            command = db.GetSqlStringCommand(strSql)
                            ' All three parameters are added regardless; when the text holds NULL
                            ' instead of a placeholder, that parameter is simply unused.
                            db.AddInParameter(command, "@chico", DbType.String, If(BE.chico, ""))
                            db.AddInParameter(command, "@grande", DbType.String, If(BE.grande, ""))
                            db.AddInParameter(command, "@estandar", DbType.String, If(BE.estandar, ""))
                            command.CommandTimeout = 100000000
                            filas = db.ExecuteNonQuery(command, transaccion)
                            ' Zero rows, for example an id that does not exist, rolls back the
                            ' audit movement too and returns False.
                            If filas = 1 Then
                                transaccion.Commit()
                                Return True
                            Else
                                transaccion.Rollback()
                                Return False
                            End If

                        End If
                    End If
                Catch ex As Exception
                    ' Rolls back the audit header and movement created above before rethrowing.
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    '////////////////////////////////////////////////////////////////////////////////////////////////        
    '//***** Trae todos los registros *****
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function traerTodos(ByVal strfiltro As String) As DataTable
        Dim db As Database = New SqlDatabase(General.Conexion)
        ' The inner joins drop rows whose person or shipment type has no match; the left join
        ' keeps rows whose idpuerto is NULL, with puerto coming back NULL.
        Dim strSql As String = "select a.idfactor_importacion_proveedor, a.idpersona, p.persona, a.idtipo_embarque, " + _
                                " t.concepto as tipoembarque, a.idpuerto, pu.concepto as puerto, a.factor, a.idauditoria, a.codigo_estado, chico,grande,estandar,factorchico,factorgrande,factorestandar,mayorigual, codigo_forpag  " + _
                                " from m_factor_importacion_proveedor a with (nolock)" + _
                                " inner join m_personas p with (nolock) " + _
                                " on p.idpersona = a.idpersona " + _
                                " left join m_puerto pu with (nolock) " + _
                                " on pu.idpuerto = a.idpuerto " + _
                                " inner join m_tipo_embarque t with (nolock) " + _
                                " on t.idtipo_embarque = a.idtipo_embarque where 1 = 1 "

        ' strfiltro is appended after "where 1 = 1", so it must begin with " and ..."; an empty
        ' filter returns every row, including those annulled with codigo_estado '02'.
        strSql = strSql & strfiltro & " order by idfactor_importacion_proveedor asc"

        Dim LoComando = db.GetSqlStringCommand(strSql)
        Try
            LoComando.CommandTimeout = 100000000
            ' ExecuteDataSet returns a DataSet, and only its first table, the one for this single
            ' select, is returned.
            Return db.ExecuteDataSet(LoComando).Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    '/////////////////////////////////////////////////////////////////////////////////////////////////
    '//***** Obtiene un Registro en base a su ID *****
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function traerPoriD(ByVal id As Integer) As FactorImportacionProveedor_BE
        Dim db As Database = New SqlDatabase(General.Conexion)
        ' isnull supplies defaults so the entity gets 0 for idpuerto and factor, '01' for
        ' codigo_estado and 'N' for each flag, while factorchico, factorgrande, factorestandar and
        ' mayorigual come back as stored, NULL included.
        Dim strSql As String = "select idFactor_Importacion_Proveedor, idPersona, idtipo_embarque," + _
                                "idpuerto=isnull(idpuerto,'0'),factor=isnull(factor,'0'),codigo_estado=isnull(codigo_estado,'01')," + _
                               "idauditoria=isnull(idauditoria,0) ,isnull(chico,'N') as chico ,isnull(grande,'N') as grande, isnull(estandar,'N') as estandar ,factorchico,factorgrande,factorestandar,mayorigual" + _
                               " from m_factor_importacion_proveedor with(nolock)" + _
                               " where idFactor_Importacion_Proveedor=" + id.ToString()
        Dim LoComando = db.GetSqlStringCommand(strSql)
        Dim LoPersonaBE = New FactorImportacionProveedor_BE()
        Try
            LoComando.CommandTimeout = 100000000
            ' The first table of the result is handed with the new entity to Util.llenaEntidad,
            ' and the same entity is returned.
            Util.llenaEntidad(LoPersonaBE, db.ExecuteDataSet(LoComando).Tables(0))
            Return LoPersonaBE
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    '//***** Eliminar Registro en la tabla *****
    '/////////////////////////////////////////////////////////////////////////////////////////////////
    Public Function anular(ByVal id As Integer, ByVal idauditoria As Integer) As Boolean
        Dim db As Database = New SqlDatabase(General.Conexion)
        Dim strSql As String 'strsql que contendra nuestra consulta
        Try ''abre el try
            Using connection As DbConnection = db.CreateConnection()
                connection.Open()
                Dim transaccion As DbTransaction = connection.BeginTransaction()
                Try
                    ' The audit header is created only when the caller passes 0; otherwise the
                    ' given id is reused.
                    If idauditoria = 0 Then idauditoria = Auditoria_DAO.Nuevo("m_factor_importacion_proveedor", transaccion)
                    If idauditoria > 0 Then

                        If Auditoria_DAO.Nuevo_Movimientos(idauditoria, 5, , transaccion) Then
                            ''construimos nuestra consulta 
                            strSql = "update m_factor_importacion_proveedor set codigo_estado='02',idauditoria='" & idauditoria & "' where idFactor_Importacion_Proveedor=" + id.ToString()
                            ' The row is not deleted: codigo_estado '02' marks it annulled, and
                            ' both read methods still return it.
                            Dim command As DbCommand = db.GetSqlStringCommand(strSql) ''creamos nuestro comando para la ejecucion de al consulta
                            command.CommandTimeout = 100000000
                            Dim filas As Integer = db.ExecuteNonQuery(command, transaccion)
                            If filas = 1 Then
                                ''confirmamos la grabación
                                transaccion.Commit()
                                Return True
                            End If
                        End If
                    End If
                    ''revertimos la grabación
                    transaccion.Rollback()
                    ' Reached when the audit id is not positive, the movement fails or the update
                    ' touches a row count other than 1; all these cases roll back and return
                    ' False.
                    Return False
                Catch ex As Exception
                    ' Rolls back any audit records written earlier in this transaction before
                    ' rethrowing with the message only.
                    transaccion.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
