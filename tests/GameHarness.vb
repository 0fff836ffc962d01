' Drives a GameForm created as Main creates it: keys go through the form's own KeyDown/KeyUp
' events, time through GameTick, drawing through its Paint event. Its state sits in private
' fields, read and set here by reflection.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class GameHarness
    Implements IDisposable

    Private Const Hidden = BindingFlags.Instance Or BindingFlags.NonPublic
    Friend ReadOnly Form As New GameForm()

    Friend Sub New()
        SetField("rnd", New Random(7))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

    Friend Function Field(name As String) As Object
        Return GetType(GameForm).GetField(name, Hidden).GetValue(Form)
    End Function

    Friend Sub SetField(name As String, value As Object)
        GetType(GameForm).GetField(name, Hidden).SetValue(Form, value)
    End Sub

    Friend Function Invoke(name As String, ParamArray args() As Object) As Object
        Return GetType(GameForm).GetMethod(name, Hidden).Invoke(Form, args)
    End Function

    Friend Sub Press(key As Keys)
        Invoke("OnKeyDown", New KeyEventArgs(key))
    End Sub

    Friend Sub Release(key As Keys)
        Invoke("OnKeyUp", New KeyEventArgs(key))
    End Sub

    Friend Sub Tick(Optional times As Integer = 1)
        For i = 1 To times
            Invoke("GameTick", Form, EventArgs.Empty)
        Next
    End Sub

    Friend Function Paint() As Bitmap
        Dim shot As New Bitmap(Form.ClientSize.Width, Form.ClientSize.Height)
        Using g = Graphics.FromImage(shot)
            Invoke("OnPaint", New PaintEventArgs(g, Form.ClientRectangle))
        End Using
        Return shot
    End Function

    ' No timed spawns, so that a test sees only what it placed.
    Friend Sub Calm()
        SetField("enemySpawnTimer", 1000000)
    End Sub

    Friend ReadOnly Property Bullets As List(Of Bullet)
        Get
            Return Field("bullets")
        End Get
    End Property

    Friend ReadOnly Property EnemyBullets As List(Of Bullet)
        Get
            Return Field("enemyBullets")
        End Get
    End Property

    Friend ReadOnly Property Enemies As List(Of Enemy)
        Get
            Return Field("enemies")
        End Get
    End Property

    Friend ReadOnly Property Powerups As List(Of PowerUp)
        Get
            Return Field("powerups")
        End Get
    End Property
End Class
