''' <summary>
''' Holds one reading of FOM, X, Y, Distance and Label through plain get/set properties, plus two
''' derived checks. The fields start at sentinel values (FOM 0, the others -2), so a new instance is
''' neither Valid nor Include until these are set.
''' </summary>
Public Class BeaconLocation
    Private iFOM As Integer = 0
    ''' <summary>
    ''' The value -2 marks an unset value, and Valid tests for only that exact number.
    ''' </summary>
    Private iX As Integer = -2
    Private iY As Integer = -2
    Private iDistance As Integer = -2
    Private sLabel As String = ""
    Public Property FOM As Integer
        Get
            Return iFOM
        End Get
        Set(value As Integer)
            iFOM = value
        End Set
    End Property

    Public Property X As Integer
        Get
            Return iX
        End Get
        Set(value As Integer)
            iX = value
        End Set
    End Property

    Public Property Y As Integer
        Get
            Return iY
        End Get
        Set(value As Integer)
            iY = value
        End Set
    End Property

    Public Property Distance As Integer
        Get
            Return iDistance
        End Get
        Set(value As Integer)
            iDistance = value
        End Set
    End Property

    Public Property Label As String
        Get
            Return sLabel
        End Get
        Set(value As String)
            sLabel = value
        End Set
    End Property

    Public ReadOnly Property Valid As Boolean
        Get
            ' This is false if FOM is 0 or X, Y or Distance still equals -2. Other negatives pass,
            ' so X = -1 counts as valid.
            Return Not (iFOM = 0 OrElse iX = -2 OrElse iY = -2 OrElse iDistance = -2)
        End Get
    End Property

    Public ReadOnly Property Include As Boolean
        Get
            ' This is stricter than Valid because any negative X, Y or Distance fails it. With X =
            ' -1, the reading is Valid but not Include.
            Return Not (iFOM = 0 OrElse iX < 0 OrElse iY < 0 OrElse iDistance < 0)
        End Get
    End Property
End Class
