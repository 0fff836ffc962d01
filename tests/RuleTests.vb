' The rules that the jobs rest on.
Public Class RuleTests
    Inherits GameHarness

    ''' <summary>
    ''' 70 and 35 percent of 1120 are 784 and 392, so 785 and 393 keep the earlier phase while 783
    ''' and 391 move on; a boss cut straight to 100 skips phase 2.
    ''' </summary>
    <Fact>
    Public Sub BossPhase_ChangesBelow70And35PercentAndCanSkipPhaseTwo()
        Dim boss As New Boss(0, 0, 280, 160, 1120, Nothing)
        For Each c In {(785, 1), (783, 2), (393, 2), (391, 3)}
            boss.Health = c.Item1
            boss.CheckPhase()
            Assert.Equal(c.Item2, boss.Phase)
        Next
        Dim hitHard As New Boss(0, 0, 280, 160, 1120, Nothing) With {.Health = 100}
        hitHard.CheckPhase()
        Assert.Equal(3, hitHard.Phase)
    End Sub

    <Fact>
    Public Sub BossVolleys_FanTrackingAndRingsByPhase()
        Calm()
        Dim boss As New Boss(130, 30, 280, 160, 1120, Nothing)
        SetField("activeBoss", boss)
        ' Each volley sets the phase from the given health, empties the enemy bullets and zeroes
        ' the boss's private fire cooldown so that one tick fires exactly one volley.
        Dim volley = Function(health As Integer) As List(Of Bullet)
                         boss.Health = health
                         boss.CheckPhase()
                         EnemyBullets.Clear()
                         GetType(Boss).GetField("fireCooldown", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(boss, 0)
                         Tick()
                         Return EnemyBullets
                     End Function
        ' The lambda returns the live enemy bullet list, so each result is checked before the next
        ' volley clears it.
        Dim fan = volley(1120)
        ' Phase 1 fires a fan of five, spread by 2 in Vx from -4 to 4.
        Assert.Equal({-4, -2, 0, 2, 4}, fan.Select(Function(b) b.Vx))
        Assert.Equal(9, volley(700).Count)
        ' At 300 health, phase 3, the volley holds 41 bullets, five of them heavy, falling at 10
        ' with damage 2.
        Dim heavy = volley(300)
        Assert.Equal(41, heavy.Count)
        Assert.Equal(5, heavy.Where(Function(b) b.Vy = 10 AndAlso b.Damage = 2).Count())
    End Sub

    <Fact>
    Public Sub RectIntersect_CountsTouchingEdges()
        ' A second rectangle at (10, 10) only touches the first one's corner and still counts; at
        ' 11 on either axis it misses.
        Assert.True(Invoke("RectIntersect", 0, 0, 10, 10, 10, 10, 5, 5))
        Assert.False(Invoke("RectIntersect", 0, 0, 10, 10, 11, 0, 5, 5))
        Assert.False(Invoke("RectIntersect", 0, 0, 10, 10, 0, 11, 5, 5))
    End Sub

    <Fact>
    Public Sub PowerupsAndLevelUps_StackOrStopAtTheirCaps()
        ' Each RapidFire adds 600 ticks, so two give 1200; shield stops at 4, and lives at 6
        ' through both a Health powerup and a level-up.
        Invoke("ApplyPowerup", PowerUpType.RapidFire)
        Invoke("ApplyPowerup", PowerUpType.RapidFire)
        Assert.Equal(1200, Field("rapidFireTicksLeft"))
        SetField("playerShield", 3)
        Invoke("ApplyPowerup", PowerUpType.Shield)
        Assert.Equal(4, Field("playerShield"))
        SetField("playerLives", 6)
        Invoke("ApplyPowerup", PowerUpType.Health)
        Invoke("StartNextLevel")
        Assert.Equal(6, Field("playerLives"))
        ' One level-up from level 20 brings the interval from 60 to 12, so it follows the level
        ' and stops at 12.
        SetField("level", 20)
        Invoke("StartNextLevel")
        Assert.Equal(12, Field("enemySpawnInterval"))
    End Sub

    <Fact>
    Public Sub Kills_DropAPowerupAboutOneTimeInSeven()
        ' With the harness's seeded Random, 2000 tries give a repeatable count near 2000 / 7,
        ' about 286; each drop lands 10 pixels left of the given x, and all three types appear.
        For i = 1 To 2000
            Invoke("TrySpawnPowerup", 100, 100)
        Next
        Assert.InRange(Powerups.Count, 230, 330)
        Assert.All(Powerups, Sub(p) Assert.Equal(90, p.X))
        Assert.Equal(3, Powerups.Select(Function(p) p.Type).Distinct().Count())
    End Sub

    <Fact>
    Public Sub EnemyMix_FollowsTheLevel()
        ' Two hundred spawns per level let every type in the mix appear: level 1 has only
        ' Flockers, level 4 adds Kamikazes and Shooters, level 6 Snipers.
        For Each c In {(1, "Flocker"), (4, "Flocker Kamikaze Shooter"), (6, "Flocker Kamikaze Shooter Sniper")}
            SetField("level", c.Item1)
            Enemies.Clear()
            For i = 1 To 200
                Invoke("SpawnEnemyForLevel")
            Next
            Assert.Equal(c.Item2, String.Join(" ", Enemies.Select(Function(en) en.Type.ToString()).Distinct().OrderBy(Function(t) t)))
        Next
    End Sub

    <Fact>
    Public Sub EnemyMovement_EachTypeByItsOwnRule()
        Dim bounds As New Size(540, 720)
        Dim moved = Function(t As EnemyType, x As Integer, y As Integer, playerX As Integer, playerY As Integer) As Enemy
                        ' Enemy and update share seed 3, so each move is repeatable; size is 40
                        ' and speed 2.
                        Dim en As New Enemy(x, y, 40, 2, t, New Random(3))
                        en.Update(bounds, playerX, playerY, New Random(3))
                        Return en
                    End Function
        ' A Flocker drifts 3 toward a fighter on its right, a Shooter falls by its speed of 2, a
        ' Kamikaze heads 5 straight at a fighter level with it, and a Sniper moves to (102, 1).
        Assert.Equal(103, moved(EnemyType.Flocker, 100, 0, 200, 650).X)
        Dim shooter = moved(EnemyType.Shooter, 100, 0, 200, 650)
        Assert.Equal(2, shooter.Y)
        Dim kamikaze = moved(EnemyType.Kamikaze, 0, 0, 100, 0)
        Assert.Equal(New Point(5, 0), New Point(kamikaze.X, kamikaze.Y))
        Dim sniper = moved(EnemyType.Sniper, 100, 0, 200, 650)
        Assert.Equal(New Point(102, 1), New Point(sniper.X, sniper.Y))
        ' Tankers starting far outside are held between x -200 and 700.
        Assert.Equal(-200, moved(EnemyType.Tanker, -500, 0, 0, 650).X)
        Assert.Equal(700, moved(EnemyType.Tanker, 900, 0, 0, 650).X)
    End Sub

    <Fact>
    Public Sub GameOver_FreezesTheGameUntilRRestoresTheStart()
        Calm()
        ' The Tanker takes the last life; the stray bullet moves 6 on that tick only, then stays
        ' at 106 for three frozen ticks, and R clears bullets and resets lives, level and
        ' interval.
        SetField("playerLives", 1)
        Enemies.Add(New Enemy(252, 650, 36, 0, EnemyType.Tanker, Nothing))
        Dim stray As New Bullet(10, 100, 6)
        EnemyBullets.Add(stray)
        Tick()
        Assert.True(Field("gameOver"))
        Tick(3)
        Assert.Equal(106, stray.Y)
        Press(Keys.R)
        Assert.False(Field("gameOver"))
        Assert.Empty(EnemyBullets)
        Assert.Equal(3, Field("playerLives"))
        Assert.Equal(1, Field("level"))
        Assert.Equal(60, Field("enemySpawnInterval"))
    End Sub
End Class
