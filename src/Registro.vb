''' <summary>
''' Holds one record as twelve string values, each kept in a private field and exposed through a
''' read-write property that returns and stores it unchanged.
''' </summary>
Public Class Registro

    ''' <summary>
    ''' Every field starts as Nothing until its property is set, so a freshly created Registro
    ''' returns Nothing, not an empty string, from each property.
    ''' </summary>
    Private _cve_mat As String
    Private _cve_gpo As String
    Private _cic_esc As String
    Private _per_imp As String
    Private _calif_fin As String
    Private _tipo_exam As String
    Private _num_acta As String
    Private _cve_salon As String
    Private _fecha_acta As String
    Private _rpe_sinod As String
    Private _oportunid As String
    Private _edo_mat As String
    ''' <summary>
    ''' Like the other eleven properties, the setter does no trimming, validation or conversion;
    ''' Nothing, an empty string and whitespace are all stored exactly as given.
    ''' </summary>
    Public Property Cve_mat() As String
        Get
            Return _cve_mat
        End Get
        Set(ByVal value As String)
            _cve_mat = value
        End Set
    End Property
    Public Property Cve_gpo() As String
        Get
            Return _cve_gpo
        End Get
        Set(ByVal value As String)
            _cve_gpo = value
        End Set
    End Property
    Public Property Cic_esc() As String
        Get
            Return _cic_esc
        End Get
        Set(ByVal value As String)
            _cic_esc = value
        End Set
    End Property
    Public Property Per_imp() As String
        Get
            Return _per_imp
        End Get
        Set(ByVal value As String)
            _per_imp = value
        End Set
    End Property
    ''' <summary>
    ''' The value is held as text, so nothing here checks that it is numeric or within any range;
    ''' code that compares or averages it must parse it first.
    ''' </summary>
    Public Property Calif_fin() As String
        Get
            Return _calif_fin
        End Get
        Set(ByVal value As String)
            _calif_fin = value
        End Set
    End Property
    Public Property Tipo_exam() As String
        Get
            Return _tipo_exam
        End Get
        Set(ByVal value As String)
            _tipo_exam = value
        End Set
    End Property
    Public Property Num_acta() As String
        Get
            Return _num_acta
        End Get
        Set(ByVal value As String)
            _num_acta = value
        End Set
    End Property
    Public Property Cve_salon() As String
        Get
            Return _cve_salon
        End Get
        Set(ByVal value As String)
            _cve_salon = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as a string rather than a Date, so no format is enforced and whatever text the caller
    ''' supplies comes back as is.
    ''' </summary>
    Public Property Fecha_acta() As String
        Get
            Return _fecha_acta
        End Get
        Set(ByVal value As String)
            _fecha_acta = value
        End Set
    End Property
    Public Property Rpe_sinod() As String
        Get
            Return _rpe_sinod
        End Get
        Set(ByVal value As String)
            _rpe_sinod = value
        End Set
    End Property
    Public Property Oportunid() As String
        Get
            Return _oportunid
        End Get
        Set(ByVal value As String)
            _oportunid = value
        End Set
    End Property
    Public Property Edo_mat() As String
        Get
            Return _edo_mat
        End Get
        Set(ByVal value As String)
            _edo_mat = value
        End Set
    End Property
End Class
