Imports System.Windows

Public Class EPoint


    ''' <summary>
    ''' Side of the shape the point is assigned to. The Byte base stores each value in a single
    ''' byte.
    ''' </summary>
    Enum Side As Byte
        Top = 0
        Right = 1
        Bottom = 2
        Left = 3
        Center = 4
    End Enum
    Private myisedge As Boolean
    Private mynum As Short
    ''' <summary>
    ''' Point and Size are structures, so X, Y, OffsetX and OffsetY can assign to the fields'
    ''' members directly. Assigning through the Point or Offset property instead would change only a
    ''' returned copy.
    ''' </summary>
    Private mypoint As Point
    Private myoffset As Size
    Private myside As Side

    ''' <summary>
    ''' Without Number and IsEdge, as for the centre point, they keep 0 and False.
    ''' </summary>
    Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal PSide As Side, Optional ByVal Number As Short = 0, Optional ByVal IsEdge As Boolean = False)
        mypoint = New Point(X, Y)
        myside = PSide
        mynum = Number
        myisedge = IsEdge
    End Sub

    Public Sub New(ByVal Point As Point, ByVal PSide As Side)
        mypoint = Point
        myside = PSide
    End Sub

    Public Property Point() As Point
        Get
            Return mypoint
        End Get
        Set(ByVal value As Point)
            mypoint = value

        End Set
    End Property

    Public Property X() As Double
        Get
            Return mypoint.X
        End Get
        Set(ByVal value As Double)
            mypoint.X = value

        End Set
    End Property

    Public Property Y() As Double
        Get
            Return mypoint.Y
        End Get
        Set(ByVal value As Double)
            mypoint.Y = value

        End Set
    End Property

    Public ReadOnly Property RelPoint() As Point
        Get
            ' The result is offset minus point, not point minus offset: offset (100, 50) and point
            ' (30, 20) give (70, 30).
            Return New Point(myoffset.Width - mypoint.X, myoffset.Height - mypoint.Y)

        End Get
    End Property

    Public ReadOnly Property RelX() As Double
        Get
            ' Same difference as RelPoint.X, computed without building a Point.
            Return myoffset.Width - mypoint.X

        End Get
    End Property


    Public ReadOnly Property RelY() As Double
        Get
            ' Same difference as RelPoint.Y, computed without building a Point.
            Return myoffset.Height - mypoint.Y

        End Get
    End Property


    Public Property IsEdge() As Boolean
        Get
            Return myisedge

        End Get
        Set(ByVal value As Boolean)
            myisedge = value

        End Set
    End Property



    Public Property Number() As Short
        Get
            Return mynum
        End Get
        Set(ByVal value As Short)
            mynum = value

        End Set
    End Property


    Public Property PSide() As Side
        Get
            Return myside
        End Get
        Set(ByVal value As Side)
            myside = value

        End Set
    End Property


    ''' <summary>
    ''' RelPoint, RelX and RelY are computed on every read, so replacing Offset changes them at
    ''' once.
    ''' </summary>
    Public Property Offset() As Size
        Get
            Return myoffset
        End Get
        Set(ByVal value As Size)
            myoffset = value
        End Set
    End Property

    Public Property OffsetX() As Double
        Get
            Return myoffset.Width
        End Get
        Set(ByVal value As Double)
            myoffset.Width = value
        End Set
    End Property

    Public Property OffsetY() As Double
        Get
            Return myoffset.Height
        End Get
        Set(ByVal value As Double)
            myoffset.Height = value
        End Set
    End Property


End Class
