Imports System.Windows

Public Class Class_EColor

    Private my_r, my_g, my_b, my_a, my_light As Byte
    Private myhex As String
    Private mycol As Windows.Media.Color


    ''' <summary>
    ''' Channel values are kept twice, in the byte fields and in mycol. Every setter writes both
    ''' copies.
    ''' </summary>
    Public Sub New(ByVal A As Byte, ByVal R As Byte, ByVal G As Byte, ByVal B As Byte)
        Me.my_r = R
        Me.my_g = G
        Me.my_b = B
        Me.my_a = A

        Me.mycol = New Windows.Media.Color()
        Me.mycol.R = Me.my_r
        Me.mycol.G = Me.my_g
        Me.mycol.B = Me.my_b
        Me.mycol.A = Me.my_a


        ' Brightness is computed once here and refreshed by the R, G, B, Color and HexColor
        ' setters, so L can return the cached value.
        Me.my_light = CalcLight()

    End Sub


    ''' <summary>
    ''' Brightness is the plain mean of R, G and B, ignoring alpha; (255, 0, 0) gives 255/3 = 85.
    ''' The Double result is narrowed to Byte on return, which rounds the fraction.
    ''' </summary>
    Private Function CalcLight() As Byte
        Return Math.Min((CDbl(Me.my_r) + CDbl(Me.my_g) + Me.my_b) / 3, 255)
    End Function

    ''' <summary>
    ''' Setting L rescales the channels through ChangeLight and then stores the requested value
    ''' rather than recomputing it from the new channels.
    ''' </summary>
    Public Property L() As Byte
        Get
            Return my_light
        End Get
        Set(ByVal value As Byte)
            mycol = ChangeLight(value)
            my_light = value

        End Set
    End Property

    Public Property R() As Byte
        Get
            Return my_r
        End Get
        Set(ByVal value As Byte)
            Me.my_r = value
            Me.mycol.R = value
            Me.my_light = CalcLight()

        End Set
    End Property


    Public Property G() As Byte
        Get
            Return my_g
        End Get
        Set(ByVal value As Byte)
            Me.my_g = value
            Me.mycol.G = value
            Me.my_light = CalcLight()
        End Set
    End Property


    Public Property B() As Byte
        Get
            Return my_b
        End Get
        Set(ByVal value As Byte)
            Me.my_b = value
            Me.mycol.B = value
            Me.my_light = CalcLight()
        End Set
    End Property


    Public Property A() As Byte
        Get
            Return my_a
        End Get
        Set(ByVal value As Byte)
            Me.my_a = value
            ' Alpha plays no part in brightness, so my_light is left as it was.
            Me.mycol.A = Me.my_a

        End Set
    End Property

    Public Property Color() As Windows.Media.Color
        Get
            Return Me.mycol
        End Get
        Set(ByVal value As Windows.Media.Color)
            ' A whole Color is copied back into the byte fields so the two copies stay in step.
            Me.mycol = value
            Me.my_a = mycol.A
            Me.my_r = mycol.R
            Me.my_g = mycol.G
            Me.my_b = mycol.B
            Me.my_light = CalcLight()


        End Set
    End Property

    Public Property HexColor() As String
        Get

            ' Hex yields uppercase digits without leading zeros, so each channel is padded to two;
            ' A=255, R=0, G=128, B=10 gives "#FF00800A".
            Return "#" & Hex(Me.my_a).PadLeft(2, "0"c) & Hex(Me.my_r).PadLeft(2, "0"c) & Hex(Me.my_g).PadLeft(2, "0"c) & Hex(Me.my_b).PadLeft(2, "0"c)
        End Get
        Set(ByVal value As String)
            ' A pair that is not valid hex makes CByte throw, and the Catch sets Color to mycol,
            ' which puts back the byte fields, and ends the setter without raising the error.
            Try
                ' Nine characters are read as one skipped leading character plus AARRGGBB, and
                ' eight as AARRGGBB alone. Any other length leaves the channels unchanged. Mid$
                ' positions are 1-based.
                If value.Length = 9 Then
                    Me.my_a = CByte("&H" & Mid$(value, 2, 2))
                    Me.my_r = CByte("&H" & Mid$(value, 4, 2))
                    Me.my_g = CByte("&H" & Mid$(value, 6, 2))
                    Me.my_b = CByte("&H" & Mid$(value, 8, 2))
                ElseIf value.Length = 8 Then
                    Me.my_a = CByte("&H" & Mid$(value, 1, 2))
                    Me.my_r = CByte("&H" & Mid$(value, 3, 2))
                    Me.my_g = CByte("&H" & Mid$(value, 5, 2))

                    Me.my_b = CByte("&H" & Mid$(value, 7, 2))
                End If
                mycol.A = my_a
                mycol.G = my_g
                mycol.B = my_b
                mycol.R = my_r
            Catch
                Me.Color = mycol
            End Try
            Me.my_light = CalcLight()


        End Set

    End Property

    ''' <summary>
    ''' Works on 0..1 fractions of the stored and requested brightness. Darkening scales each
    ''' channel by LNew/LK, so (200, 100, 0) with brightness 100 set to 50 becomes (100, 50, 0).
    ''' Lightening moves each channel toward 255 by deltaL, so grey 51 set to 153 gives deltaL = 1 -
    ''' 102/204 = 0.5, and 51 + 204*0.5 = 153. The byte fields are overwritten as well as returned.
    ''' </summary>
    Public Function ChangeLight(ByVal Light As Byte) As System.Windows.Media.Color
        Dim LK, koef, deltaL, LNew As Double
        Dim ret As System.Windows.Media.Color
        ret = New System.Windows.Media.Color()

        LNew = Light / 255
        LK = Me.my_light / 255

        deltaL = 1 - (1 - LNew) / (1 - LK) ' 1-(1-1)/(1-1)
        ' Black has LK of zero, so koef is set to zero instead of dividing by it.
        If LK = 0 Then
            koef = 0
        Else
            koef = LNew / LK
        End If

        If LNew <= LK Then
            Me.my_r = koef * Me.my_r
            Me.my_g = koef * Me.my_g
            Me.my_b = koef * Me.my_b
        Else
            Me.my_r = Me.my_r + (255 - Me.my_r) * deltaL
            Me.my_g = Me.my_g + (255 - Me.my_g) * deltaL
            Me.my_b = Me.my_b + (255 - Me.my_b) * deltaL

        End If
        ret.R = Me.my_r
        ret.G = Me.my_g
        ret.B = Me.my_b

        ' Alpha is carried over unchanged; only R, G and B are rescaled.
        ret.A = my_a
        Return ret

    End Function

End Class
