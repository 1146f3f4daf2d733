' Reads and writes rows of the sys_menus table through Enterprise Library's SqlDatabase, using the
' connection string in General.Conexion. Listar_Todos returns one module's active menus as a
' DataTable, and Obtener maps a single row onto a Menu_BE. Nuevo and Actualiza each open their own
' connection and transaction, get or reuse an audit id and record an audit movement through
' Auditoria_DAO, then run one INSERT or UPDATE inside that same transaction. Every method rethrows
' failures as a plain Exception that carries only the original message.
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class Menu_DAO
  ''' <summary>
  ''' Rows with a NULL codigo_estado count as '01', so they are listed as active. A NULL idpadre
  ''' comes back as 0, so top-level entries sort first, followed by children grouped by parent and
  ''' ordered by orden. The enum is concatenated into the text, so its numeric value lands in the
  ''' quoted literal.
  ''' </summary>
  Public Shared Function Listar_Todos(ByVal IdModulo As General.eModulo) As DataTable
    Dim _Database As SqlDatabase
    Dim _Command As Common.DbCommand
    Dim _sql As String
    _sql = "SELECT idmenu,menu,ISNULL(idpadre,0) AS idpadre,formulario,flag_menu,flag_operativo," & _
    "idprograma,idproyecto FROM sys_menus WHERE idmodulo='" & IdModulo & "' AND ISNULL(codigo_estado,'01')='01' ORDER BY idpadre,orden"
    _Database = New SqlDatabase(BusinessEntities.General.Conexion)
    _Command = _Database.GetSqlStringCommand(_sql)
    Dim dt As New DataTable
    Try
      _Command.CommandTimeout = 100000000
      ' An empty result still yields an empty DataTable from the first result set, not Nothing.
      dt = _Database.ExecuteDataSet(_Command).Tables(0)
      Return dt
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Returns True only when the audit header exists, the audit movement succeeds and the INSERT
  ''' affects exactly one row; in every other non-exception case it rolls back and returns False.
  ''' </summary>
  Public Shared Function Nuevo(ByVal BE As Menu_BE) As Boolean
    Dim _Database As New SqlDatabase(General.Conexion)
    Dim _Command As Common.DbCommand
    Dim _sql As String = ""
    Dim idmenu As Integer = 0

    Try
      Using _Tra As Common.DbConnection = _Database.CreateConnection
        _Tra.Open()
        Dim _Transaccion As Common.DbTransaction
        _Transaccion = _Tra.BeginTransaction
        Try
          ' An IdAuditoria of 0 means no audit header yet, so one is created in this transaction
          ' and written back onto BE. A result of 0 or less skips the insert and leads to
          ' rollback.
          If BE.IdAuditoria = 0 Then
            BE.IdAuditoria = Auditoria_DAO.Nuevo("SYS_MENUS", _Transaccion)
          End If
          If BE.IdAuditoria > 0 Then
            Dim bAuMo As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_DAO.eTipo_Movimiento.Insertar, BE.Menu, _Transaccion)
            If bAuMo Then
              ' The new id is the highest existing idmenu plus one; for example, a table whose top
              ' id is 7 gives 8, and an empty table gives 1. UPDLOCK with HOLDLOCK keeps the read
              ' lock until this transaction commits or rolls back.
              _sql = "SELECT TOP 1 idmenu FROM sys_menus WITH (UPDLOCK, HOLDLOCK) ORDER BY idmenu DESC"
              _Command = _Database.GetSqlStringCommand(_sql)
              _Command.CommandTimeout = 100000000
              Using _Reader As Common.DbDataReader = _Database.ExecuteReader(_Command, _Transaccion)
                With _Reader
                  If .HasRows Then
                    While .Read
                      ' TOP 1 means this loop runs at most once.
                      idmenu = _Reader("idmenu") + 1
                    End While
                  Else
                    idmenu = 1
                  End If
                End With
              End Using
              _sql = ""
              _Command.Dispose()
              ' An IdPadre, IdPrograma or IdProyecto of 0, and an empty Formulario, are stored as
              ' SQL NULL. CByte throws for an IdProyecto above 255, and the outer catch then rolls
              ' back and rethrows.
              _sql = "INSERT INTO sys_menus (idmenu,menu,idpadre,idmodulo,orden,idprograma,idproyecto,formulario,flag_menu,flag_operativo,codigo_estado, idauditoria)" & _
              " VALUES ('" & idmenu & "'," & _
              "@menu," & _
              "" & _
              IIf(BE.IdPadre = 0, "NULL", "'" & BE.IdPadre & "'") & "," & _
              "@idmodulo,'" & _
              BE.Orden & "'," & _
              "" & _
              IIf(BE.IdPrograma = 0, "NULL", "'" & CUInt(BE.IdPrograma) & "'") & "," & _
              "" & _
              IIf(BE.IdProyecto = 0, "NULL", "'" & CByte(BE.IdProyecto) & "'") & "," & _
              "" & _
              IIf(BE.Formulario = "", "NULL", "@formulario") & "," & _
              "@flag_menu,@flag_operativo," & _
              "@codigo_estado,'" & BE.IdAuditoria & "')"
              _Command = _Database.GetSqlStringCommand(_sql)
              ' Nothing strings are sent as empty strings, so these columns receive '' rather than
              ' NULL.
              _Database.AddInParameter(_Command, "@menu", DbType.String, If(BE.Menu, ""))
              ' @formulario is added only when the SQL text references it, matching the IIf in the
              ' INSERT.
              If BE.Formulario <> "" Then
                _Database.AddInParameter(_Command, "@formulario", DbType.String, BE.Formulario)
              End If
              _Database.AddInParameter(_Command, "@flag_menu", DbType.String, If(BE.Flag_Menu, ""))
              _Database.AddInParameter(_Command, "@flag_operativo", DbType.String, If(BE.Flag_Operativo, ""))
              _Database.AddInParameter(_Command, "@idmodulo", DbType.String, If(BE.IdModulo, ""))
              _Database.AddInParameter(_Command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
              _Command.CommandTimeout = 100000000
              If _Database.ExecuteNonQuery(_Command, _Transaccion) = 1 Then
                _Transaccion.Commit()
                Return True
              End If
            End If
          End If
          ' Reached when the audit step fails or the row count is not 1, so the audit rows written
          ' earlier in this transaction are undone too.
          _Transaccion.Rollback()
          Return False
        Catch ex As Exception
          _Transaccion.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Looks up one menu by id. When no row matches, it returns a new Menu_BE with IdMenu 0, so
  ''' callers must test IdMenu rather than Nothing.
  ''' </summary>
  Public Shared Function Obtener(ByVal IdMenu As Integer) As Menu_BE
    Dim _Database As New SqlDatabase(BusinessEntities.General.Conexion)
    Dim _Command As Common.DbCommand
    Dim _sql As String
    _sql = "SELECT idmenu,menu,idpadre,formulario,orden,flag_menu,flag_operativo,idprograma,idproyecto" & _
    ",idmodulo,codigo_estado,idauditoria" & _
    " FROM sys_menus" & _
    " WHERE idmenu='" & IdMenu & "'"
    _Command = _Database.GetSqlStringCommand(_sql)
    Dim BE As New Menu_BE

    Try
      _Command.CommandTimeout = 100000000
      Using _Reader As Common.DbDataReader = _Database.ExecuteReader(_Command)
        With _Reader
          If .HasRows Then
            While .Read
              ' Each NULL column falls back to a default: 0 for numbers, "" for text, "N" for the
              ' flags and idmodulo, and "01" for codigo_estado, the same value Listar_Todos treats
              ' as active.
              BE.IdMenu = IIf(IsDBNull(_Reader("idmenu")) = True, 0, _Reader("idmenu"))
              BE.Menu = IIf(IsDBNull(_Reader("menu")) = True, "", _Reader("menu"))
              BE.IdPadre = IIf(IsDBNull(_Reader("idpadre")) = True, 0, _Reader("idpadre"))
              BE.Formulario = IIf(IsDBNull(_Reader("formulario")) = True, "", _Reader("formulario"))
              BE.Orden = IIf(IsDBNull(_Reader("orden")) = True, 0, _Reader("orden"))
              BE.Flag_Menu = IIf(IsDBNull(_Reader("flag_menu")) = True, "N", _Reader("flag_menu"))
              BE.Flag_Operativo = IIf(IsDBNull(_Reader("flag_operativo")) = True, "N", _Reader("flag_operativo"))
              ' idprograma is narrowed to UShort and idproyecto to Byte. A stored value outside
              ' those ranges throws, and the catch rethrows it.
              BE.IdPrograma = CUShort(IIf(IsDBNull(_Reader("idprograma")) = True, 0, _Reader("idprograma")))
              BE.IdProyecto = CByte(IIf(IsDBNull(_Reader("idproyecto")) = True, 0, _Reader("idproyecto")))
              BE.IdModulo = IIf(IsDBNull(_Reader("idmodulo")) = True, "N", _Reader("idmodulo"))
              BE.Codigo_Estado = IIf(IsDBNull(_Reader("codigo_estado")) = True, "01", _Reader("codigo_estado"))
              BE.IdAuditoria = IIf(IsDBNull(_Reader("idauditoria")) = True, 0, _Reader("idauditoria"))

            End While
            Return BE
          End If
        End With
      End Using
      ' Only reached when no row matched.
      BE.IdMenu = 0
      Return BE
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

  End Function
  ''' <summary>
  ''' Mirrors Nuevo but updates the row whose idmenu equals BE.IdMenu. Because the same 0 or empty
  ''' to NULL mapping applies, passing 0 or "" clears those columns.
  ''' </summary>
  Public Shared Function Actualiza(ByVal BE As Menu_BE) As Boolean
    Dim _sql As String = ""
    Dim _Database As New SqlDatabase(General.Conexion)
    Dim _Command As Common.DbCommand
    Try
      Using _Tra As Common.DbConnection = _Database.CreateConnection
        _Tra.Open()
        Dim _Transaccion As Common.DbTransaction
        _Transaccion = _Tra.BeginTransaction
        Try
          ' An IdAuditoria already loaded by Obtener is reused, so the Actualizar movement is
          ' added under the existing audit header instead of a new one.
          If BE.IdAuditoria = 0 Then
            BE.IdAuditoria = Auditoria_DAO.Nuevo("SYS_MENUS", _Transaccion)
          End If
          If BE.IdAuditoria > 0 Then
            Dim bAuMo As Boolean = Auditoria_DAO.Nuevo_Movimientos(BE.IdAuditoria, Auditoria_DAO.eTipo_Movimiento.Actualizar, BE.Menu, _Transaccion)
            If bAuMo Then
              _sql = "UPDATE sys_menus SET menu=@menu," & _
              "idproyecto=" & IIf(BE.IdProyecto = 0, "NULL", "'" & CByte(BE.IdProyecto) & "'") & "," & _
              "formulario=" & IIf(BE.Formulario = "", "NULL", "@formulario") & "," & _
              "idprograma=" & IIf(BE.IdPrograma = 0, "NULL", "'" & CUInt(BE.IdPrograma) & "'") & "," & _
              "idpadre=" & IIf(BE.IdPadre = 0, "NULL", "'" & BE.IdPadre & "'") & "," & _
              "orden='" & BE.Orden & "'," & _
              "idmodulo=@idmodulo," & _
              "flag_operativo=@flag_operativo," & _
              "flag_menu=@flag_menu," & _
              "codigo_estado=@codigo_estado," & _
              "idauditoria='" & BE.IdAuditoria & "' " & _
              "WHERE idmenu='" & BE.IdMenu & "'"
              _Command = _Database.GetSqlStringCommand(_sql)
              _Database.AddInParameter(_Command, "@menu", DbType.String, If(BE.Menu, ""))
              ' As in Nuevo, @formulario exists only when the SQL names it, otherwise the command
              ' would carry an unused parameter.
              If BE.Formulario <> "" Then
                _Database.AddInParameter(_Command, "@formulario", DbType.String, BE.Formulario)
              End If
              _Database.AddInParameter(_Command, "@flag_operativo", DbType.String, If(BE.Flag_Operativo, ""))
              _Database.AddInParameter(_Command, "@flag_menu", DbType.String, If(BE.Flag_Menu, ""))
              _Database.AddInParameter(_Command, "@idmodulo", DbType.String, If(BE.IdModulo, ""))
              _Database.AddInParameter(_Command, "@codigo_estado", DbType.String, If(BE.Codigo_Estado, ""))
              _Command.CommandTimeout = 100000000
              ' An IdMenu that matches no row affects 0 rows, so the method rolls back, including
              ' the audit movement, and returns False.
              If _Database.ExecuteNonQuery(_Command, _Transaccion) = 1 Then
                _Transaccion.Commit()
                Return True
              End If
            End If
          End If
          _Transaccion.Rollback()
          Return False
        Catch ex As Exception
          _Transaccion.Rollback()
          Throw New Exception(ex.Message)
        End Try
      End Using
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function
End Class
