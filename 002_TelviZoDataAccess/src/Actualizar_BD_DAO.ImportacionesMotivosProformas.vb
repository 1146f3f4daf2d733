' Brings a SQL Server schema up to date by adding columns that other code expects. Every function
' follows the same path: it asks Existe_Campo whether the column is already there and returns True
' at once if so. Otherwise it builds a fresh SqlDatabase from General.Conexion(), runs one ALTER
' TABLE text command, and returns the result of ExecuteNonQuery converted to Boolean. The
' functions share no fields, so each can be called alone and in any order, and a repeat call after
' success sends no SQL. Only the proforma-totals function adds several columns in one batch.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class Actualizar_BD_DAO

  ''' <summary>
  ''' A count above zero from Existe_Campo is taken to mean idgestor already exists, and nothing
  ''' reaches the server. Zero or a negative count falls through to the ALTER TABLE.
  ''' </summary>
  Public Shared Function Campo_add_idgestor_COMPRAS_PARAMETROS() As Boolean
    If Existe_Campo("idgestor", "COMPRAS_PARAMETROS") > 0 Then Return True
    Dim sql As String = "alter table COMPRAS_PARAMETROS add idgestor integer"
    ' A new SqlDatabase is built on each call from the connection string that General.Conexion()
    ' supplies, so nothing is cached between these functions.
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      ' CommandTimeout is in seconds. 100000000 / 86400 is about 1157 days, so in practice the
      ' ALTER runs until the server finishes, even if it must wait for locks on a busy table.
      comando.CommandTimeout = 100000000
      ' The Integer from ExecuteNonQuery becomes a Boolean here: any nonzero value gives True and
      ' 0 gives False. SQL Server reports -1 for statements other than INSERT, UPDATE and DELETE,
      ' so a successful ALTER TABLE yields True.
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      ' Any failure, such as a missing table or a permission error, is rethrown as a plain
      ' Exception that carries only the message text, not the original exception type or stack
      ' trace.
      Throw New Exception(ex.Message)
    End Try
    ' This line is reached only when the ALTER raised nothing, because the catch block always
    ' throws.
    Return rpta
  End Function
  Public Shared Function Campo_add_ruta_gestor_COMPRAS_PARAMETROS() As Boolean
    If Existe_Campo("ruta_gestor", "COMPRAS_PARAMETROS") > 0 Then Return True
    ' ruta_gestor holds at most 300 characters per row.
    Dim sql As String = "alter table COMPRAS_PARAMETROS add ruta_gestor varchar(300)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  ''' <summary>
  ''' The column is added as nullable with no default, so rows already in kardex_valorizado hold
  ''' NULL in idempresa until other code writes a value.
  ''' </summary>
  Public Shared Function Campo_add_idempresa_kardex_valorizado() As Boolean
    If Existe_Campo("idempresa", "kardex_valorizado") > 0 Then Return True
    Dim sql As String = "alter table kardex_valorizado add idempresa integer"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_codigo_producto_importaciones_detalle() As Boolean
    If Existe_Campo("codigo_producto", "importaciones_detalle") > 0 Then Return True
    ' codigo_producto is limited to 20 characters, and existing detail rows start with NULL.
    Dim sql As String = "alter table importaciones_detalle add codigo_producto varchar(20)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_flag_partidas_inventarios_inventarios_parametros() As Boolean
    If Existe_Campo("flag_partidas_inventarios", "inventarios_parametros") > 0 Then Return True
    ' char(1) stores exactly one character. Rows present before the ALTER start with NULL rather
    ' than any flag character.
    Dim sql As String = "alter table inventarios_parametros add flag_partidas_inventarios char(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_flag_maquinaria_inventarios_inventarios_parametros() As Boolean
    ' This targets the same table as the previous function but a different column. Each is checked
    ' and added on its own, so either may run first.
    If Existe_Campo("flag_maquinaria_inventarios", "inventarios_parametros") > 0 Then Return True
    Dim sql As String = "alter table inventarios_parametros add flag_maquinaria_inventarios char(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_NUMERO_DUA_IMPORTACIONES_CABECERA() As Boolean
    If Existe_Campo("NUMERO_DUA", "IMPORTACIONES_CABECERA") > 0 Then Return True
    ' NUMERO_DUA is added as a nullable VARCHAR(60), so existing IMPORTACIONES_CABECERA rows keep
    ' working with NULL there.
    Dim sql As String = "alter table IMPORTACIONES_CABECERA add NUMERO_DUA VARCHAR(60)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_IDGRUPO_PRODUCTOS() As Boolean
    If Existe_Campo("IDGRUPO", "PRODUCTOS") > 0 Then Return True
    ' IDGRUPO is a plain INTEGER with no constraint, so the column itself accepts any integer or
    ' NULL.
    Dim sql As String = "alter table PRODUCTOS add IDGRUPO INTEGER"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_CUENTA_ACTIVO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
    ' This is the first of three functions that widen M_TIPO_PRODUCTO_CUENTA_ANIO. Each uses its
    ' own connection and command, so if, say, the CUENTA_GASTO call fails, CUENTA_ACTIVO stays
    ' added and CUENTA_COSTO can still be added by its own call.
    If Existe_Campo("CUENTA_ACTIVO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then Return True
    Dim sql As String = "ALTER TABLE M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_ACTIVO VARCHAR(30)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_CUENTA_GASTO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
    If Existe_Campo("CUENTA_GASTO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then Return True
    ' The width of 30 matches the other two account columns on this table.
    Dim sql As String = "ALTER TABLE M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_GASTO VARCHAR(30)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_CUENTA_COSTO_M_TIPO_PRODUCTO_CUENTA_ANIO() As Boolean
    If Existe_Campo("CUENTA_COSTO", "M_TIPO_PRODUCTO_CUENTA_ANIO") > 0 Then Return True
    ' This is the last of the three account columns, checked and added independently of the
    ' others.
    Dim sql As String = "ALTER TABLE M_TIPO_PRODUCTO_CUENTA_ANIO add CUENTA_COSTO VARCHAR(30)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_ABREVIADO_M_AREA_TRABAJO() As Boolean
    If Existe_Campo("ABREVIADO", "M_AREA_TRABAJO") > 0 Then Return True
    ' ABREVIADO allows up to 30 characters and starts as NULL on existing rows.
    Dim sql As String = "ALTER TABLE M_AREA_TRABAJO add ABREVIADO VARCHAR(30)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_IDMODULO_COMPRAS_SOLICITUD_CABECERA() As Boolean
    If Existe_Campo("IDMODULO", "COMPRAS_SOLICITUD_CABECERA") > 0 Then Return True
    ' IDMODULO is added as a nullable INTEGER, so rows created before this change have no value in
    ' it.
    Dim sql As String = "ALTER TABLE COMPRAS_SOLICITUD_CABECERA add IDMODULO INTEGER"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_IMPORTE_TOTAL_compras_proforma_proveedor() As Boolean
    ' All six columns of the batch below are checked. The method returns early only when every
    ' one of them is present.
    If Existe_Campo("IMPORTE_TOTAL", "compras_proforma_proveedor ") > 0 AndAlso
      Existe_Campo("PORC_IMPUESTO", "compras_proforma_proveedor ") > 0 AndAlso
      Existe_Campo("IMPORTE_SUBTOTAL", "compras_proforma_proveedor ") > 0 AndAlso
      Existe_Campo("IMPORTE_IMPUESTO", "compras_proforma_proveedor ") > 0 AndAlso
      Existe_Campo("IMPORTE_DESCUENTO", "compras_proforma_proveedor ") > 0 AndAlso
      Existe_Campo("IMPORTE_INAFECTO", "compras_proforma_proveedor ") > 0 Then Return True
    ' Each statement in the batch is guarded by COL_LENGTH, which returns NULL for a missing
    ' column, so only absent columns are added. For example, if IMPORTE_TOTAL and PORC_IMPUESTO
    ' exist and the other four do not, the first and fourth IFs skip and four ALTERs run.
    ' decimal(18,2) keeps 16 digits before the point and 2 after. No transaction wraps the batch,
    ' so columns added before a failing statement stay added, and a rerun adds only those still
    ' missing.
    Dim sql As String = "if COL_LENGTH('compras_proforma_proveedor','PORC_IMPUESTO') is null alter table compras_proforma_proveedor add PORC_IMPUESTO decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_SUBTOTAL') is null alter table compras_proforma_proveedor add IMPORTE_SUBTOTAL decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_IMPUESTO') is null alter table compras_proforma_proveedor add IMPORTE_IMPUESTO decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_TOTAL') is null alter table compras_proforma_proveedor add IMPORTE_TOTAL decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_DESCUENTO') is null alter table compras_proforma_proveedor add IMPORTE_DESCUENTO decimal(18,2);if COL_LENGTH('compras_proforma_proveedor','IMPORTE_INAFECTO') is null alter table compras_proforma_proveedor add IMPORTE_INAFECTO decimal(18,2);"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      ' The batch is sent as one command, so the single Integer converted here covers all six
      ' guarded statements together.
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_FLAG_COMPRAS_M_PERSONAS_CONTACTO() As Boolean
    If Existe_Campo("FLAG_COMPRAS", "m_personas_contacto") > 0 Then Return True
    ' FLAG_COMPRAS is a one-character flag on contact rows, and existing contacts start with NULL.
    Dim sql As String = "ALTER TABLE m_personas_contacto add FLAG_COMPRAS CHAR(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_documento_referencia_compras_proforma_proveedor() As Boolean
    If Existe_Campo("DOCUMENTO_REFERENCIA", "compras_proforma_proveedor") > 0 Then Return True
    ' DOCUMENTO_REFERENCIA sits on the same table as the six-column batch but is not part of it,
    ' so it needs its own call.
    Dim sql As String = "ALTER TABLE compras_proforma_proveedor add DOCUMENTO_REFERENCIA VARCHAR(80)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_GLOSA_compras_proforma_proveedor() As Boolean
    If Existe_Campo("GLOSA", "compras_proforma_proveedor") > 0 Then Return True
    ' GLOSA is VARCHAR(300), the same width as GLOSA_PROFORMA_PROVEEDOR added further down, so a
    ' value moved between the two columns fits without truncation.
    Dim sql As String = "ALTER TABLE compras_proforma_proveedor add GLOSA VARCHAR(300)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_flag_verdetalleap_compras_parametros() As Boolean
    If Existe_Campo("flag_verdetalleap", "compras_parametros") > 0 Then Return True
    ' This is the first of three one-character flags added to compras_parametros. Each flag costs
    ' its own existence check and round trip to the server.
    Dim sql As String = "ALTER TABLE compras_parametros add flag_verdetalleap CHAR(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_flag_partidaoc_compras_parametros() As Boolean
    If Existe_Campo("flag_partidaoc", "compras_parametros") > 0 Then Return True
    ' flag_partidaoc is added independently of the neighbouring flags, so a failure here leaves
    ' them unaffected.
    Dim sql As String = "ALTER TABLE compras_parametros add flag_partidaoc CHAR(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_flag_partidasc_compras_parametros() As Boolean
    If Existe_Campo("flag_partidasc", "compras_parametros") > 0 Then Return True
    ' This is the last compras_parametros flag. Like the others, it is char(1) and NULL on
    ' existing rows.
    Dim sql As String = "ALTER TABLE compras_parametros add flag_partidasc CHAR(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_glosa_proforma_proveedor_compras_proforma_comparativo_detalle() As Boolean
    If Existe_Campo("GLOSA_PROFORMA_PROVEEDOR", "compras_proforma_comparativo_detalle") > 0 Then Return True
    ' The 300-character width matches GLOSA on compras_proforma_proveedor.
    Dim sql As String = "ALTER TABLE compras_proforma_comparativo_detalle add GLOSA_PROFORMA_PROVEEDOR VARCHAR(300)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

  Public Shared Function Campo_add_IDMOVIMIENTO_documentos_motivos() As Boolean
    If Existe_Campo("IDMOVIMIENTO", "documentos_motivos") > 0 Then Return True
    ' This is the first of three columns added to documentos_motivos. It is a nullable INTEGER
    ' with no foreign key, so the column itself does not check referenced ids.
    Dim sql As String = "ALTER TABLE documentos_motivos add IDMOVIMIENTO INTEGER"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_IDAUDITORIA_documentos_motivos() As Boolean
    If Existe_Campo("IDAUDITORIA", "documentos_motivos") > 0 Then Return True
    ' IDAUDITORIA is added alone. Whether IDMOVIMIENTO was added first makes no difference to this
    ' call.
    Dim sql As String = "ALTER TABLE documentos_motivos add IDAUDITORIA INTEGER"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_FLAG_CONTRA_OD_documentos_motivos() As Boolean
    If Existe_Campo("FLAG_CONTRA_OD", "documentos_motivos") > 0 Then Return True
    ' FLAG_CONTRA_OD is a one-character flag that starts as NULL on existing motivos rows.
    Dim sql As String = "ALTER TABLE documentos_motivos add FLAG_CONTRA_OD CHAR(1)"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_IDKARDEX_DETALLE_DOCUMENTO() As Boolean
    If Existe_Campo("IDKARDEX", "DETALLE_DOCUMENTO") > 0 Then Return True
    ' IDKARDEX is added with no constraint linking it to any other table, so any integer or NULL
    ' is accepted.
    Dim sql As String = "ALTER TABLE DETALLE_DOCUMENTO add IDKARDEX INTEGER"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function
  Public Shared Function Campo_add_IDTRANSACCION_DETALLE_KARDEX() As Boolean
    If Existe_Campo("IDTRANSACCION", "DETALLE_KARDEX") > 0 Then Return True
    ' IDTRANSACCION follows the same pattern: a nullable INTEGER added only when Existe_Campo
    ' reports no existing column.
    Dim sql As String = "ALTER TABLE DETALLE_KARDEX add IDTRANSACCION INTEGER"
    Dim db As SqlDatabase = New SqlDatabase(General.Conexion())
    Dim comando As DbCommand = db.GetSqlStringCommand(sql)
    Dim rpta As Boolean
    Try
      comando.CommandTimeout = 100000000
      rpta = db.ExecuteNonQuery(comando)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return rpta
  End Function

End Class
