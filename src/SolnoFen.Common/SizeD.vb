Friend Structure SizeD

    ''' <summary>
    ''' Builds a new value on each read.
    ''' </summary>
    Public Shared ReadOnly Property Zero As SizeD
        Get
            Dim oZero As SizeD = New SizeD(0, 0, 0)
            Return oZero
        End Get
    End Property

    Public Width As Double
    Public Height As Double
    Public Deep As Double

    ''' <summary>
    ''' Deep defaults to 0 for plain two-dimensional sizes.
    ''' </summary>
    Public Sub New(ByVal w As Double, ByVal h As Double, Optional ByVal D As Double = 0)
        Me.Width = w
        Me.Height = h
        Me.Deep = D
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        'True if no size is positive
        'False if at least one size is positive
        Get
            ' Zero or negative counts as no size, so (0, 5, 0) is not empty while (-1, 0, 0) is.
            ' Falling through returns False.
            If Me.Width <= 0 AndAlso Me.Height <= 0 AndAlso Deep <= 0 Then
                Return True

            End If
        End Get

    End Property


End Structure
