''' <summary>
''' An admission record of one person: identity, contact and referral data, and health questions.
''' Each health question is kept as a text pair, with the answer in one property and its detail in
''' the matching _Especifica one. Flags such as Flag_Docente and Tiene_Hijos are also text.
''' </summary>
Public Class Admision_BE

    Public Property Apellido_Materno As String
    Public Property Apellido_Paterno As String
    Public Property Centro_Laboral_Estudio As String
    Public Property Codigo_Admision As String
    Public Property Codigo_Alumno As String
    Public Property Codigo_Estado As String
    ''' <summary>
    ''' This is an Integer here, while ActualizacionDatos_BE.UBIGEO is text, so convert when copying
    ''' between them.
    ''' </summary>
    Public Property Codigo_Ubigeo As Integer
    Public Property Domicilio As String
    Public Property Email As String
    Public Property Enfermedad_Cardiaca As String
    Public Property Enfermedad_Cardiaca_Especifica As String
    Public Property Enfermedad_Respiratoria As String
    Public Property Enfermedad_Respiratoria_Especifica As String
    ''' <summary>
    ''' Date is a value type, so an unset date reads as Date.MinValue, not Nothing.
    ''' </summary>
    Public Property Fecha_Admision As Date
    Public Property Fecha_Nacimiento As Date
    Public Property Flag_Docente As String
    Public Property IdAuditoria As Integer
    Public Property Movil As String
    Public Property Nombres As String
    Public Property Numero_Identidad As String
    Public Property Operaciones_Recientes As String
    Public Property Operaciones_Recientes_Especifica As String
    Public Property Otros As String
    Public Property Otros_Especifica As String
    Public Property Referido_Por As String
    Public Property Sexo As String
    Public Property Telefonos As String
    Public Property Tiene_Hijos As String
    Public Property Tipo_Identidad As String
End Class
