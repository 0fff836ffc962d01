' One test for each job of the game, each from the player's start.
Public Class JobTests
    Inherits GameHarness

    ''' <summary>
    ''' Beyond title, size and border, the start is checked by pixels: the fighter must cover (270,
    ''' 665) in light blue, and the top 30 rows must equal a reference HUD drawn in Consolas 12 at
    ''' (6, 6) on black.
    ''' </summary>
    <Fact>
    Public Sub Start_OpensTheFixedWindowWithTheFighterAndTheHud()
        Assert.Equal("F-22 - Enhanced VB.NET", Form.Text)
        Assert.Equal(New Size(540, 720), Form.ClientSize)
        Assert.Equal(FormBorderStyle.FixedSingle, Form.FormBorderStyle)
        Dim stars As List(Of Star) = Field("stars")
        Assert.Equal(128, stars.Count)
        ' The Y values are copied out first so that, after three ticks, each of the 128 stars can
        ' be shown to have moved.
        Dim before = stars.Select(Function(st) st.Y).ToList()
        Tick(3)
        Assert.All(Enumerable.Range(0, 128), Sub(i) Assert.NotEqual(before(i), stars(i).Y))
        ' R brings the game back to its start after those ticks, and emptying the star list keeps
        ' stars out of the pixels compared below.
        Press(Keys.R)
        stars.Clear()
        Dim shot = Paint()
        Assert.Equal(Color.LightBlue.ToArgb(), shot.GetPixel(270, 665).ToArgb())
        Dim hud As New Bitmap(540, 720)
        Using g = Graphics.FromImage(hud), f As New Font("Consolas", 12)
            g.Clear(Color.Black)
            g.DrawString("Score: 0   Level: 1   Lives: 3   Shield: 0", f, Brushes.White, 6, 6)
        End Using
        For x = 0 To 539
            For y = 0 To 29
                Assert.Equal(hud.GetPixel(x, y), shot.GetPixel(x, y))
            Next
        Next
    End Sub

    <Fact>
    Public Sub Fly_MovesSixPixelsATickWhileHeldAndStaysInTheWindow()
        ' The fighter starts at x 250, so one held tick of Left gives 244, and the tick after
        ' release leaves it there.
        Calm()
        Press(Keys.Left)
        Tick()
        Release(Keys.Left)
        Tick()
        Assert.Equal(244, Field("playerX"))
        ' 120 ticks of D and W are 720 pixels of travel, far more than needed to reach the limits
        ' x 500 and y 0.
        Press(Keys.D)
        Press(Keys.W)
        Tick(120)
        Assert.Equal(500, Field("playerX"))
        Assert.Equal(0, Field("playerY"))
    End Sub

    <Fact>
    Public Sub Fire_SpaceFiresRisingBulletsEvery12TicksOr4WithRapidFire()
        Calm()
        Press(Keys.Space)
        Tick()
        Dim first = Bullets.Single()
        Assert.Equal(266, first.X)
        Assert.Equal(628, first.Y)
        ' With a cooldown of 12, the second bullet comes on the 12th tick after the first, not the
        ' 11th.
        Tick(11)
        Assert.Equal(1, Bullets.Count)
        Tick()
        Assert.Equal(2, Bullets.Count)
        SetField("rapidFireTicksLeft", 600)
        ' Zeroing the cooldown lets rapid fire start at once; with its cooldown of 4, the five
        ' ticks fire on the first and fifth, taking the count from 2 to 4.
        SetField("canShootCooldown", 0)
        Tick(5)
        Assert.Equal(4, Bullets.Count)
        Release(Keys.Space)
        Tick(70)
        Assert.Empty(Bullets)
    End Sub

    <Fact>
    Public Sub EnemyWaves_SpawnByLevelAtTheIntervalAndShootersAim()
        ' Without Calm, level 1 spawns a Flocker on the first tick and the next on tick 62, so 60
        ' further ticks add nothing.
        Tick()
        Assert.Equal(EnemyType.Flocker, Enemies.Single().Type)
        Tick(60)
        Assert.Equal(1, Enemies.Count)
        Tick()
        Assert.Equal(2, Enemies.Count)

        Calm()
        Enemies.Clear()
        Dim shooter As New Enemy(256, 300, 28, 0, EnemyType.Shooter, Nothing) With {.ShootProbability = 1}
        Enemies.Add(shooter)
        ' This Flocker starts at y 900, below the 720-pixel window, and the tick removes it,
        ' leaving only the shooter.
        Enemies.Add(New Enemy(250, 900, 36, 2, EnemyType.Flocker, Nothing))
        Tick()
        Assert.Same(shooter, Enemies.Single())
        Dim shot = EnemyBullets.Single()
        ' With the fighter near x 250 and the shooter at 256 above it, the aimed shot falls fast
        ' and almost straight down.
        Assert.True(shot.Vy > 3 AndAlso Math.Abs(shot.Vx) <= 1)
        EnemyBullets.Clear()
        ' Below the fighter the shooter aims upward; afterwards its probability is zeroed so no
        ' more shots come, and the fighter moves to x 0, out of that shot's way.
        shooter.Y = 700
        Tick()
        shooter.ShootProbability = 0
        SetField("playerX", 0)
        Assert.True(EnemyBullets.Single().Vy < 0)
        Tick(200)
        Assert.Empty(EnemyBullets)
    End Sub

    <Fact>
    Public Sub ShootDown_HitsTakeDamageAndAKillScores()
        Calm()
        ' The target spans x 252 to 288 over the muzzle at 266, so the bullets fired on ticks 1
        ' and 13 both reach it: 8 ticks cover the first hit, 14 more the second, which ends its
        ' last 4 health and scores 15.
        Dim target As New Enemy(252, 560, 36, 0, EnemyType.Flocker, Nothing)
        Enemies.Add(target)
        Press(Keys.Space)
        Tick(8)
        Assert.Equal(12, target.Health)
        target.Health = 4
        Tick(14)
        Assert.Empty(Enemies)
        Assert.Equal(15, Field("score"))
    End Sub

    <Fact>
    Public Sub Powerups_FallAndApplyWhenTouched()
        Calm()
        ' The far powerup only falls, 2 pixels a tick; the one at (258, 640) overlaps the fighter,
        ' is taken on the same tick and raises the shield from 0 to 2.
        Dim falling As New PowerUp(100, 100, PowerUpType.Shield)
        Powerups.Add(falling)
        Powerups.Add(New PowerUp(258, 640, PowerUpType.Shield))
        Tick()
        Assert.Equal(102, falling.Y)
        Assert.Same(falling, Powerups.Single())
        Assert.Equal(2, Field("playerShield"))
    End Sub

    <Fact>
    Public Sub TakingHits_CostShieldThenLivesUntilGameOver()
        Calm()
        ' One shield point absorbs the first hit, so lives stay at 3.
        SetField("playerShield", 1)
        EnemyBullets.Add(New Bullet(266, 650, 0))
        Tick()
        Assert.Equal(0, Field("playerShield"))
        Assert.Equal(3, Field("playerLives"))
        EnemyBullets.Add(New Bullet(266, 650, 0))
        ' With no shield left, the bullet and the Tanker each cost a life, 3 to 1, and the contact
        ' also destroys the Tanker.
        Enemies.Add(New Enemy(252, 650, 36, 0, EnemyType.Tanker, Nothing))
        Tick()
        Assert.Equal(1, Field("playerLives"))
        Assert.Empty(Enemies)
        ' A boss whose 280 by 160 body covers the fighter takes the last life and ends the game.
        SetField("activeBoss", New Boss(200, 600, 280, 160, 1120, Nothing))
        Tick()
        Assert.Equal(0, Field("playerLives"))
        Assert.True(Field("gameOver"))
    End Sub

    <Fact>
    Public Sub Boss_EntersChangesPhaseAndItsDeathRaisesTheLevel()
        Calm()
        ' A score of 350 brings the boss in on the next tick with 1120 health, entering from y
        ' -240 above the window.
        SetField("score", 350)
        Tick()
        Dim boss As Boss = Field("activeBoss")
        Assert.Equal(1120, boss.MaxHealth)
        Assert.Equal(-240, boss.Y)
        ' 700 is below 70 percent of 1120 (784), so the boss enters phase 2 and releases six
        ' Kamikazes.
        boss.Health = 700
        Tick()
        Assert.Equal(2, boss.Phase)
        Assert.Equal(6, Enemies.Where(Function(en) en.Type = EnemyType.Kamikaze).Count())
        ' With them cleared, a motionless bullet inside the boss finishes it in one tick: 1000
        ' points, level 2, a life (3 to 4), an interval of 55 instead of 60 and a new boss of 1340
        ' health.
        Enemies.Clear()
        boss.Health = 1
        boss.Y = 30
        Bullets.Add(New Bullet(boss.X + 100, boss.Y + 100, 0))
        Tick()
        Assert.Equal(1350, Field("score"))
        Assert.Equal(2, Field("level"))
        Assert.Equal(4, Field("playerLives"))
        Assert.Equal(55, Field("enemySpawnInterval"))
        Assert.Equal(1340, DirectCast(Field("activeBoss"), Boss).MaxHealth)
    End Sub

    <Fact>
    Public Sub PauseRestartQuit_PStopsTimeRRestartsEscCloses()
        Calm()
        Press(Keys.Right)
        Press(Keys.P)
        Tick()
        Assert.Equal(250, Field("playerX"))
        Press(Keys.P)
        Tick()
        Assert.Equal(256, Field("playerX"))
        SetField("score", 90)
        Press(Keys.R)
        Assert.Equal(0, Field("score"))
        ' The form is shown first so that the close caused by Escape also disposes it.
        Form.Show()
        Press(Keys.Escape)
        Assert.True(Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub Sounds_AreLoadedFromTheSoundsFolderBesideTheExe()
        ' Sounds are looked up beside the started exe, so the game runs as a player starts it;
        ' mono's trace shows each SoundPlayer it creates.
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "F22.exe")
        ' Mono's trace of SoundPlayer writes to standard output, so each sound path the game uses
        ' shows up there.
        Dim start As New ProcessStartInfo("mono", "--trace=T:System.Media.SoundPlayer """ & exe & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim trace As New Text.StringBuilder()
        Using game = Process.Start(start)
            ' The reader stops at the end of output or once levelup.wav appears, and the wait
            ' gives it at most 60 seconds.
            Task.Run(Sub()
                         Dim line As String
                         Do
                             line = game.StandardOutput.ReadLine()
                             SyncLock trace
                                 trace.AppendLine(line)
                             End SyncLock
                         Loop Until line Is Nothing OrElse line.Contains("levelup.wav")
                     End Sub).Wait(60000)
            ' The game runs until closed, so it is killed whether or not the reader finished.
            game.Kill()
        End Using
        ' The reader task may still be appending if the wait timed out, hence the lock.
        SyncLock trace
            For Each name In {"shoot", "explosion", "powerup", "boss_enter", "levelup"}
                Assert.Contains(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sounds", name & ".wav"), trace.ToString())
            Next
        End SyncLock
    End Sub
End Class
