''' <summary>
''' Stores an element number and a Double array with indices 0 to 24, reached through the default
''' indexer so an instance reads like an array.
''' </summary>
Public Class DBEAM
    Private _E_NO As Integer


    Dim D1(24) As Double


    Public Property E_NO As Integer
        Get
            Return _E_NO
        End Get
        Set(ByVal value As Integer)
            _E_NO = value
        End Set
    End Property


    ''' <summary>
    ''' There is no bounds check, so an index outside 0–24 throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property DB(i As Integer) As Double
        Get
            DB = D1(i)
        End Get
        Set(value As Double)
            D1(i) = value
        End Set
    End Property



End Class
