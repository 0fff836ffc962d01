' A single-window vertical shooter built on Windows Forms, with all game state held in GameForm
' fields. A UI timer calls GameTick about every 16 ms, and each tick runs a fixed sequence: scroll
' stars, move the player, fire, move bullets, spawn and update enemies, run the boss, resolve
' collisions, handle powerups, spawn the boss, then Invalidate. The Paint handler only reads that
' state and draws it. Key events only set flags that the next tick reads. Enemy and Boss move
' themselves in their own Update methods, while GameForm decides when they shoot and applies all
' damage. Bullet, PowerUp and Star are plain data that the form moves.
Imports System.IO
Imports System.Media

Module F22Game
    ' Entry point — run the form
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Run blocks until the form closes, and Escape calls Close, so that key also ends Main.
        Application.Run(New GameForm())
    End Sub

    '============================
    '   GAME FORM / 2D GAME
    '============================
    Partial Public Class GameForm
        Inherits Form

        ' Game loop timer
        Private ReadOnly gameTimer As New Timer()
        ''' <summary>
        ''' One Random serves stars, spawns, shot chances and powerup drops. It is also passed into
        ''' Enemy and Boss so they draw from the same sequence.
        ''' </summary>
        Private ReadOnly rnd As New Random()

        ' Player & movement
        Private playerX As Integer
        Private playerY As Integer
        Private playerSpeed As Integer = 6
        ''' <summary>
        ''' The player is treated as a playerSize square in every collision test. Enemy shots aim at
        ''' its center, which is playerX + playerSize \ 2.
        ''' </summary>
        Private playerSize As Integer = 40 ' player bounding box (triangle + base)
        Private playerLives As Integer = 3
        ''' <summary>
        ''' Each shield point absorbs one hit before lives are touched. ApplyPowerup caps shields at
        ''' 4.
        ''' </summary>
        Private playerShield As Integer = 0

        ' Bullets, enemies, powerups, boss
        Private bullets As New List(Of Bullet)()
        ''' <summary>
        ''' Every bullet in this list can hit only the player, and player bullets can hit only
        ''' enemies and the boss, so the two lists never need telling apart.
        ''' </summary>
        Private enemyBullets As New List(Of Bullet)()   ' enemy shots
        Private enemies As New List(Of Enemy)()
        Private powerups As New List(Of PowerUp)()
        ''' <summary>
        ''' At most one boss exists at a time. While it is set, the timed enemy spawner is skipped,
        ''' but existing enemies, swarms and minions keep updating.
        ''' </summary>
        Private activeBoss As Boss = Nothing

        ' Game state
        Private level As Integer = 1
        Private score As Integer = 0
        Private paused As Boolean = False
        Private gameOver As Boolean = False

        ' Spawn control
        Private enemySpawnTimer As Integer = 0
        ''' <summary>
        ''' StartNextLevel lowers this by 5 per level with a floor of 12. Level 2 gives 55, and
        ''' level 11 would give 10, so it is clamped to 12.
        ''' </summary>
        Private enemySpawnInterval As Integer = 60 ' lower -> more difficulty
        ''' <summary>
        ''' Counts ticks until the player may fire again. It is decremented once per tick before the
        ''' fire check.
        ''' </summary>
        Private canShootCooldown As Integer = 0
        Private baseFireDelay As Integer = 12 ' the player's normal fire rate
        ''' <summary>
        ''' While this is above zero, the fire delay drops from 12 ticks to 4. Pickups add 600 ticks
        ''' to it, so they stack.
        ''' </summary>
        Private rapidFireTicksLeft As Integer = 0

        ' Input flags (WASD + Arrows)
        Private isLeft As Boolean = False
        Private isRight As Boolean = False
        Private isUp As Boolean = False
        Private isDown As Boolean = False
        ''' <summary>
        ''' These flags are set in KeyDown and cleared in KeyUp, and GameTick reads them every tick.
        ''' Motion and firing therefore last exactly as long as a key is held, regardless of
        ''' keyboard auto-repeat.
        ''' </summary>
        Private isShooting As Boolean = False

        ' Starfield for background
        Private stars As New List(Of Star)

        ' Sounds
        Private soundShoot As SoundPlayer = Nothing
        ''' <summary>
        ''' Each sound field stays Nothing when its wave file is absent. Every Play call in the form
        ''' checks for Nothing first, so missing sounds simply stay silent.
        ''' </summary>
        Private soundExplosion As SoundPlayer = Nothing
        Private soundPowerup As SoundPlayer = Nothing
        Private soundBossEnter As SoundPlayer = Nothing
        Private soundLevelUp As SoundPlayer = Nothing

        Public Sub New()
            Text = "F-22 - Enhanced VB.NET"
            ClientSize = New Size(540, 720) ' fixed window size
            ' The whole frame is redrawn every tick. DoubleBuffered plus the SetStyle flags below
            ' draw into an off-screen buffer so the picture does not flicker.
            DoubleBuffered = True
            FormBorderStyle = FormBorderStyle.FixedSingle
            MaximizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            ' ClientSize is set above first because the start position depends on it. With 540x720
            ' and size 40 this gives X = 270 - 20 = 250 and Y = 720 - 40 - 30 = 650.
            playerX = ClientSize.Width \ 2 - playerSize \ 2
            playerY = ClientSize.Height - playerSize - 30

            ' game loop timer
            gameTimer.Interval = 16 ' ~60 FPS
            ' A Windows Forms Timer raises Tick on the UI thread, so GameTick, the key handlers
            ' and Paint never run at the same time and share fields without locking.
            AddHandler gameTimer.Tick, AddressOf GameTick
            gameTimer.Start()

            ' input events
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            ' The form has no child controls, so it keeps keyboard focus and receives these key
            ' events directly.
            AddHandler KeyDown, AddressOf GameForm_KeyDown
            AddHandler KeyUp, AddressOf GameForm_KeyUp
            AddHandler Paint, AddressOf GameForm_Paint

            ' ResetGame calls InitStars again, so at startup the star field is built twice. Only
            ' the second build is kept.
            LoadSounds()
            InitStars()
            ResetGame()
        End Sub

        ' Load sound effects if present in Sounds\ folder next to exe
        Private Sub LoadSounds()
            ' Each file is checked with File.Exists before a SoundPlayer is created for it. The
            ' Catch swallows any remaining path or IO exception, leaving the affected sounds as
            ' Nothing.
            Try
                Dim soundsDir = Path.Combine(Application.StartupPath, "Sounds")
                If Directory.Exists(soundsDir) Then
                    If File.Exists(Path.Combine(soundsDir, "shoot.wav")) Then
                        soundShoot = New SoundPlayer(Path.Combine(soundsDir, "shoot.wav"))
                    End If
                    If File.Exists(Path.Combine(soundsDir, "explosion.wav")) Then
                        soundExplosion = New SoundPlayer(Path.Combine(soundsDir, "explosion.wav"))
                    End If
                    If File.Exists(Path.Combine(soundsDir, "powerup.wav")) Then
                        soundPowerup = New SoundPlayer(Path.Combine(soundsDir, "powerup.wav"))
                    End If
                    If File.Exists(Path.Combine(soundsDir, "boss_enter.wav")) Then
                        soundBossEnter = New SoundPlayer(Path.Combine(soundsDir, "boss_enter.wav"))
                    End If
                    If File.Exists(Path.Combine(soundsDir, "levelup.wav")) Then
                        soundLevelUp = New SoundPlayer(Path.Combine(soundsDir, "levelup.wav"))
                    End If
                End If
            Catch ex As Exception
                ' ignore missing/invalid wave files
            End Try
        End Sub

        Private Sub InitStars()
            ' Builds three parallax layers of 61, 41 and 26 stars (For runs to its upper bound
            ' inclusive) with speeds 0.4, 1.0 and 2.2. Random.Next excludes its upper bound, so
            ' sizes are 1, 1–2 and 2–3 pixels, and faster layers get bigger stars.
            stars.Clear()
            ' create 3 layers of stars for parallax effect
            For i = 0 To 60
                stars.Add(New Star(rnd.Next(0, ClientSize.Width), rnd.Next(0, ClientSize.Height), rnd.Next(1, 2), 0.4F))
            Next
            For i = 0 To 40
                stars.Add(New Star(rnd.Next(0, ClientSize.Width), rnd.Next(0, ClientSize.Height), rnd.Next(1, 3), 1.0F))
            Next
            For i = 0 To 25
                stars.Add(New Star(rnd.Next(0, ClientSize.Width), rnd.Next(0, ClientSize.Height), rnd.Next(2, 4), 2.2F))
            Next
        End Sub

        ''' <summary>
        ''' Returns every gameplay value to its starting state, including the pause flag. Input
        ''' flags and loaded sounds are left alone. R calls it at any moment, mid-game included.
        ''' </summary>
        Private Sub ResetGame()
            bullets.Clear()
            enemyBullets.Clear()
            enemies.Clear()
            powerups.Clear()
            activeBoss = Nothing
            level = 1
            score = 0
            playerLives = 3
            playerShield = 0
            paused = False
            gameOver = False
            enemySpawnInterval = 60
            enemySpawnTimer = 0
            canShootCooldown = 0
            rapidFireTicksLeft = 0
            playerX = ClientSize.Width \ 2 - playerSize \ 2
            playerY = ClientSize.Height - playerSize - 30
            InitStars()
        End Sub

        Private Sub StartNextLevel()
            ' Level 3, for example, sets the interval to max(12, 60 - 10) = 50. A life is added
            ' but capped at 6.
            level += 1
            ' increase difficulty
            enemySpawnInterval = Math.Max(12, 60 - (level - 1) * 5)
            ' reward small health
            playerLives = Math.Min(6, playerLives + 1)
            If soundLevelUp IsNot Nothing Then soundLevelUp.Play()
        End Sub

        ''' <summary>
        ''' Arrow keys and WASD map to the same flags. P, R and Escape act on the press itself and
        ''' have no KeyUp counterpart.
        ''' </summary>
        Private Sub GameForm_KeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Left, Keys.A
                    isLeft = True
                Case Keys.Right, Keys.D
                    isRight = True
                Case Keys.Up, Keys.W
                    isUp = True
                Case Keys.Down, Keys.S
                    isDown = True
                Case Keys.Space
                    isShooting = True
                Case Keys.P
                    ' A pause only stops simulation. GameTick still calls Invalidate so the PAUSED
                    ' overlay stays drawn.
                    paused = Not paused
                Case Keys.R
                    ResetGame()
                Case Keys.Escape
                    Close()
            End Select
        End Sub

        Private Sub GameForm_KeyUp(sender As Object, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Left, Keys.A
                    isLeft = False
                Case Keys.Right, Keys.D
                    isRight = False
                Case Keys.Up, Keys.W
                    isUp = False
                Case Keys.Down, Keys.S
                    isDown = False
                Case Keys.Space
                    isShooting = False
            End Select
        End Sub

        '============================
        '   MAIN LOOP
        '============================
        Private Sub GameTick(sender As Object, e As EventArgs)
            ' While paused or after game over, nothing moves, but the frame is still repainted.
            ' The stages below run in a fixed order: positions are updated before collisions are
            ' tested, so hits use this tick's positions.
            If paused OrElse gameOver Then
                Invalidate()
                Return
            End If

            ' Update stars for parallax background
            For Each s In stars
                ' Star Y is a Single, so slow stars gain fractions of a pixel each tick. A star
                ' leaving the bottom re-enters just above the top at a new random X.
                s.Y += s.Speed
                If s.Y > ClientSize.Height Then
                    s.Y = -2
                    s.X = rnd.Next(0, ClientSize.Width)
                End If
            Next

            ' ============================
            '   PLAYER MOVEMENT (smooth)
            ' ============================
            Dim moveX As Integer = 0
            Dim moveY As Integer = 0
            ' Opposite keys cancel out, and diagonal movement applies 6 pixels on both axes.
            If isLeft Then moveX -= playerSpeed
            If isRight Then moveX += playerSpeed
            If isUp Then moveY -= playerSpeed
            If isDown Then moveY += playerSpeed

            playerX += moveX
            playerY += moveY

            ' clamp to play area
            playerX = Math.Max(0, Math.Min(ClientSize.Width - playerSize, playerX))
            ' Keeps the whole 40-pixel square on screen. X stays in 0..500 and Y in 0..680.
            playerY = Math.Max(0, Math.Min(ClientSize.Height - playerSize, playerY))

            ' ============================
            '   HANDLE SHOOTING
            ' ============================
            If canShootCooldown > 0 Then canShootCooldown -= 1
            If rapidFireTicksLeft > 0 Then rapidFireTicksLeft -= 1

            ' A held Space fires as soon as the cooldown reaches zero. Without rapid fire that is
            ' one shot every 12 ticks, about 5 per second.
            If isShooting AndAlso canShootCooldown <= 0 Then
                FirePlayerBullet()
                ' With rapid fire the delay is max(2, 12 \ 3) = 4 ticks. rapidFireTicksLeft was
                ' already decremented above, so it counts the current tick.
                canShootCooldown = If(rapidFireTicksLeft > 0, Math.Max(2, baseFireDelay \ 3), baseFireDelay)
            End If

            ' ============================
            '   UPDATE BULLETS (player)
            ' ============================
            For i = bullets.Count - 1 To 0 Step -1
                ' Each list in this method is walked from the end, so RemoveAt(i) only shifts
                ' elements that were already visited.
                Dim b = bullets(i)
                b.Y += b.Vy
                b.X += b.Vx
                ' Player bullets are created with Vy -10, so they leave through the top. The side
                ' limits catch any that were given a horizontal speed.
                If b.Y < -40 OrElse b.X < -60 OrElse b.X > ClientSize.Width + 60 Then
                    bullets.RemoveAt(i)
                End If
            Next

            ' ============================
            '   UPDATE ENEMY BULLETS
            ' ============================
            For i = enemyBullets.Count - 1 To 0 Step -1
                Dim eb = enemyBullets(i)
                eb.Y += eb.Vy
                eb.X += eb.Vx

                ' Enemy bullets are discarded 40 px past the bottom or the top, or 80 px beyond
                ' either side.
                If eb.Y > ClientSize.Height + 40 OrElse eb.Y < -40 OrElse eb.X < -80 OrElse eb.X > ClientSize.Width + 80 Then
                    enemyBullets.RemoveAt(i)
                End If
            Next

            ' ============================
            '   SPAWN ENEMIES
            ' ============================
            If activeBoss Is Nothing Then
                ' After a spawn, the wait is the interval minus a random 0..level-1. For example,
                ' at level 3 with interval 50 the next spawn comes in 48–50 ticks, and never
                ' sooner than 6.
                If enemySpawnTimer <= 0 Then
                    SpawnEnemyForLevel()
                    ' randomize next spawn - depends on level
                    enemySpawnTimer = Math.Max(6, enemySpawnInterval - rnd.Next(0, Math.Max(1, level)))
                Else
                    enemySpawnTimer -= 1
                End If
            End If
            ' Update enemies & allow shooters to fire
            For i = enemies.Count - 1 To 0 Step -1
                Dim en = enemies(i)
                ' The enemy moves first, so any shot it fires below starts from its new position.
                en.Update(ClientSize, playerX, playerY, rnd)

                If en.CanShoot Then
                    ' This is rolled independently every tick. A Shooter at 0.02 fires roughly
                    ' once every 50 ticks, and a Sniper at 0.008 roughly once every 125.
                    If rnd.NextDouble() < en.ShootProbability Then
                        ' aimed shot toward player
                        Dim shot = New Bullet(en.X + en.Size \ 2 - 4, en.Y + en.Size, 6)
                        ' compute vector to player
                        Dim dx = playerX + playerSize \ 2 - shot.X
                        ' The vector to the player's center is normalized and scaled by ShotSpeed.
                        ' For example, dx 30, dy 40 gives dist 50, and speed 3.8 gives Vx =
                        ' CInt(2.28) = 2 and Vy = CInt(3.04) = 3.
                        Dim dy = playerY + playerSize \ 2 - shot.Y
                        Dim dist = Math.Sqrt(dx * dx + dy * dy)
                        If dist <> 0 Then
                            shot.Vx = CInt(dx / dist * en.ShotSpeed)
                            shot.Vy = CInt(dy / dist * en.ShotSpeed)
                        Else
                            ' When the shot starts exactly at the player's center, it keeps the
                            ' straight-down Vy of 6 from the Bullet constructor.
                            shot.Vx = 0
                        End If
                        enemyBullets.Add(shot)
                    End If
                End If

                ' remove out-of-bounds
                If en.Y > ClientSize.Height + 120 Then
                    ' Enemies are dropped 120 pixels past the bottom or fully 120 pixels beyond
                    ' either side. Continue For skips the second check once the enemy is gone.
                    enemies.RemoveAt(i)
                    Continue For
                End If
                If en.X + en.Size < -120 OrElse en.X > ClientSize.Width + 120 Then
                    enemies.RemoveAt(i)
                    Continue For
                End If
            Next

            ' ============================
            '   BOSS BEHAVIOR
            ' ============================
            If activeBoss IsNot Nothing Then
                activeBoss.Update(ClientSize, playerX, playerY, rnd)
                ' The phase is sampled before and after CheckPhase, so minions appear only on the
                ' tick the health threshold is crossed.
                Dim oldPhase = activeBoss.Phase
                activeBoss.CheckPhase()
                If activeBoss.Phase <> oldPhase Then
                    ' spawn special minions at start of a phase change
                    Dim num = 3 + activeBoss.Phase
                    For s = 0 To num
                        ' The loop runs 0 To num inclusive, so entering phase 2 adds 6 Kamikaze
                        ' enemies and entering phase 3 adds 7. They appear 10–59 pixels below the
                        ' boss.
                        enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), activeBoss.Y + activeBoss.Size + rnd.Next(10, 60), 28, 2 + rnd.Next(0, 2), EnemyType.Kamikaze, rnd))
                    Next
                End If

                ' FireCount and fireRate were set by Update from the phase as it stood before
                ' CheckPhase. On the tick a phase changes, the volley still uses the previous
                ' phase's counts.
                If activeBoss.CanFire Then
                    ' boss fires based on phase with different patterns
                    Select Case activeBoss.Phase
                        Case 1
                            For i = 0 To activeBoss.FireCount - 1
                                ' The bullets fan out around the boss's center. With FireCount 5,
                                ' the offset i - 2 runs -2..2, giving x shifts of -28..28 and Vx
                                ' of -4..4, all falling at Vy 6.
                                Dim bx = activeBoss.X + activeBoss.Size \ 2 - 6 + (i - activeBoss.FireCount \ 2) * 14
                                Dim by = activeBoss.Y + activeBoss.Size
                                Dim bb = New Bullet(bx, by, 6)
                                bb.Vx = (i - activeBoss.FireCount \ 2) * 2
                                enemyBullets.Add(bb)
                            Next
                        Case 2
                            ' tracking shots
                            For i = 0 To activeBoss.FireCount + 1
                                ' Phase 2 fires FireCount + 2 shots, which is 9 with FireCount 7.
                                ' Each starts at a random X across the boss and flies toward the
                                ' player's center at speed 4.
                                Dim bx = activeBoss.X + rnd.Next(10, activeBoss.Size - 10)
                                Dim by = activeBoss.Y + activeBoss.Size
                                Dim bb = New Bullet(bx, by, 6)
                                Dim dx = playerX + playerSize \ 2 - bb.X
                                Dim dy = playerY + playerSize \ 2 - bb.Y
                                Dim dist = Math.Sqrt(dx * dx + dy * dy)
                                If dist <> 0 Then
                                    bb.Vx = CInt(dx / dist * 4)
                                    bb.Vy = CInt(dy / dist * 4)
                                End If
                                enemyBullets.Add(bb)
                            Next
                        Case 3
                            ' phase 3: ring + laser-like
                            ' ring
                            Dim rings = 2
                            For ring = 0 To rings - 1
                                Dim count = 18
                                For a = 0 To count - 1
                                    ' Two rings of 18 bullets are spaced 20 degrees apart. The
                                    ' second ring is rotated 0.1 radian and is one unit faster (5
                                    ' versus 4), and CInt rounds the velocities to whole pixels.
                                    Dim ang = a * (Math.PI * 2 / count) + ring * 0.1
                                    Dim vx = CInt(Math.Cos(ang) * (4 + ring))
                                    Dim vy = CInt(Math.Sin(ang) * (4 + ring))
                                    Dim bb = New Bullet(activeBoss.X + activeBoss.Size \ 2, activeBoss.Y + activeBoss.Size \ 2, vy)
                                    bb.Vx = vx
                                    enemyBullets.Add(bb)
                                Next
                            Next
                            ' tracking shots stronger
                            For k = -2 To 2
                                ' Five heavier bolts fall at Vy 10, spread 18 pixels apart with Vx
                                ' from -2 to 2.
                                Dim bb = New Bullet(activeBoss.X + activeBoss.Size \ 2 + k * 18, activeBoss.Y + activeBoss.Size, 10)
                                bb.Vx = k
                                bb.W = 6 : bb.H = 18
                                bb.Damage = 2
                                enemyBullets.Add(bb)
                            Next
                    End Select
                    ' The cooldown restarts from the fireRate set in this tick's Update: 90, 60 or
                    ' 36 ticks for phases 1 to 3.
                    activeBoss.TriggerFireCooldown()
                End If
            End If

            ' ============================
            '   BULLET / ENEMY COLLISIONS (player bullets)
            ' ============================
            For ib = bullets.Count - 1 To 0 Step -1
                ' Each player bullet hits at most one target. Enemies are tested first, and the
                ' boss only if no enemy was hit, because the bullet has already been removed by
                ' then.
                Dim b = bullets(ib)
                Dim hit = False

                ' enemies
                For ie = enemies.Count - 1 To 0 Step -1
                    Dim en = enemies(ie)
                    If RectIntersect(b.X, b.Y, b.W, b.H, en.X, en.Y, en.Size, en.Size) Then
                        ' Player bullets deal 4, so a Flocker (16) needs 4 hits and a Shooter (12)
                        ' needs 3. Score and a possible drop are granted only on the killing hit.
                        en.Health -= b.Damage
                        bullets.RemoveAt(ib)
                        hit = True
                        ' small hit feedback
                        If en.Health <= 0 Then
                            score += en.ScoreValue
                            ' drop chance
                            TrySpawnPowerup(en.X + en.Size \ 2, en.Y + en.Size \ 2)
                            If soundExplosion IsNot Nothing Then soundExplosion.Play()
                            enemies.RemoveAt(ie)
                        End If
                        Exit For
                    End If
                Next

                If hit Then Continue For

                ' boss
                If activeBoss IsNot Nothing AndAlso RectIntersect(b.X, b.Y, b.W, b.H, activeBoss.X, activeBoss.Y, activeBoss.Size, activeBoss.Size) Then
                    activeBoss.Health -= b.Damage
                    bullets.RemoveAt(ib)
                    If activeBoss.Health <= 0 Then
                        score += activeBoss.ScoreValue
                        ' Clearing activeBoss re-enables timed spawning. Since the kill adds 1000
                        ' points and the next level's threshold rises by only 350, the boss-spawn
                        ' check later in this same tick always finds the score high enough.
                        activeBoss = Nothing
                        ' reward & new level
                        StartNextLevel()
                        If soundExplosion IsNot Nothing Then soundExplosion.Play()
                    End If
                    Continue For
                End If
            Next

            '============================
            '   ENEMY BULLET vs PLAYER
            ' ============================
            For ieb = enemyBullets.Count - 1 To 0 Step -1
                Dim eb = enemyBullets(ieb)
                ' An enemy bullet costs one shield point or one life regardless of its Damage
                ' value. Damage is only read when player bullets hit enemies or the boss.
                If RectIntersect(eb.X, eb.Y, eb.W, eb.H, playerX, playerY, playerSize, playerSize) Then
                    enemyBullets.RemoveAt(ieb)
                    ' if shield -> absorb
                    If playerShield > 0 Then
                        playerShield -= 1
                    Else
                        playerLives -= 1
                        If soundExplosion IsNot Nothing Then soundExplosion.Play()
                    End If
                    ' Setting gameOver does not stop the rest of this tick. It only makes the next
                    ' ticks skip simulation.
                    If playerLives <= 0 Then
                        gameOver = True
                    End If
                End If
            Next

            ' ============================
            '   ENEMY vs PLAYER
            ' ============================
            For ie = enemies.Count - 1 To 0 Step -1
                Dim en = enemies(ie)
                ' A crash destroys the enemy without awarding its score and costs one shield point
                ' or one life.
                If RectIntersect(en.X, en.Y, en.Size, en.Size, playerX, playerY, playerSize, playerSize) Then
                    ' destroy enemy when crashing and damage player
                    enemies.RemoveAt(ie)
                    If playerShield > 0 Then
                        playerShield -= 1
                    Else
                        playerLives -= 1
                    End If
                    If soundExplosion IsNot Nothing Then soundExplosion.Play()
                    If playerLives <= 0 Then gameOver = True
                End If
            Next

            ' ============================
            '   BOSS vs PLAYER
            ' ============================
            If activeBoss IsNot Nothing AndAlso RectIntersect(activeBoss.X, activeBoss.Y, activeBoss.Size, activeBoss.Size, playerX, playerY, playerSize, playerSize) Then
                ' Contact is checked every tick. While the boss overlaps the player, it loses 10
                ' health and the player loses a shield point or life on each tick.
                activeBoss.Health -= 10
                If playerShield > 0 Then
                    playerShield -= 1
                Else
                    playerLives -= 1
                End If
                If soundExplosion IsNot Nothing Then soundExplosion.Play()
                If activeBoss.Health <= 0 Then
                    score += activeBoss.ScoreValue
                    activeBoss = Nothing
                    StartNextLevel()
                End If
                If playerLives <= 0 Then gameOver = True
            End If

            ' ============================
            '   UPDATE POWERUPS & PICKUP
            ' ============================
            For ip = powerups.Count - 1 To 0 Step -1
                Dim pu = powerups(ip)
                ' Powerups fall 2 pixels per tick. They are applied on touch, or removed once 40
                ' pixels below the screen.
                pu.Y += 2
                If RectIntersect(playerX, playerY, playerSize, playerSize, pu.X, pu.Y, pu.W, pu.H) Then
                    ' apply effect
                    ApplyPowerup(pu.Type)
                    If soundPowerup IsNot Nothing Then soundPowerup.Play()
                    powerups.RemoveAt(ip)
                ElseIf pu.Y > ClientSize.Height + 40 Then
                    powerups.RemoveAt(ip)
                End If
            Next

            ' ============================
            '   BOSS SPAWN CONDITIONS
            ' ============================
            If activeBoss Is Nothing Then
                ' boss appears when score threshold for level reached
                If score >= level * 350 Then
                    ' The boss appears once the score reaches level * 350, which is 350 at level
                    ' 1, with 900 + 220 * level health (1120 at level 1). It starts centered at X
                    ' 130 and Y -240.
                    activeBoss = New Boss(ClientSize.Width \ 2 - 140, -240, 280, 160, 900 + level * 220, rnd)
                    If soundBossEnter IsNot Nothing Then soundBossEnter.Play()
                End If
            End If

            ' ============================
            '   RANDOM POWERUP SPAWN (rare)
            ' ============================
            If rnd.NextDouble() < 0.001 + level * 0.0009 Then
                ' spawn health pickup occasionally
                powerups.Add(New PowerUp(rnd.Next(40, ClientSize.Width - 40), -20, PowerUpType.Health))
            End If

            ' ============================
            '   RARELY: FORMATION swarm event
            ' ============================
            If rnd.NextDouble() < 0.002 + level * 0.001 Then
                ' create a small swarm that forms a line
                Dim startX = rnd.Next(40, ClientSize.Width - 40)
                ' Adds n + 1 Flockers in a diagonal line. At level 1, n = 2 gives 3 enemies, 36
                ' pixels apart horizontally (the first one 36 pixels left of startX) and 30 pixels
                ' apart vertically above the screen.
                Dim n = 2 + level \ 3
                For s = 0 To n
                    enemies.Add(New Enemy(startX + (s - 1) * 36, -40 - s * 30, 32, 2 + rnd.Next(0, 2), EnemyType.Flocker, rnd))
                Next
            End If

            ' ============================
            '   REPAINT
            ' ============================
            Invalidate()
        End Sub

        ''' <summary>
        ''' X = playerX + 16 centers the default 8-pixel bullet on the 40-pixel player.
        ''' </summary>
        Private Sub FirePlayerBullet()
            ' one bullet from the fighter's nose, rising straight up
            bullets.Add(New Bullet(playerX + playerSize \ 2 - 4, playerY - 12, -10))
            If soundShoot IsNot Nothing Then soundShoot.Play()
        End Sub

        ''' <summary>
        ''' X is drawn from 16..491 at this size. Levels 1–2 spawn only Flockers. Levels 3–5 split
        ''' 50/30/20 between Flocker, Shooter and Kamikaze. Level 6 and up split 35/30/20/15, adding
        ''' Snipers, and rnd.Next(0, 1) is always 0, so Snipers always get speed 1.
        ''' </summary>
        Private Sub SpawnEnemyForLevel()
            ' pick enemy type based on level and randomness
            Dim choice = rnd.Next(0, 100)
            If level < 3 Then
                ' early levels: only flockers
                enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 36, 2 + rnd.Next(0, 2), EnemyType.Flocker, rnd))
            ElseIf level < 6 Then
                If choice < 50 Then
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 36, 2 + rnd.Next(0, 3), EnemyType.Flocker, rnd))
                ElseIf choice < 80 Then
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 28, 3 + rnd.Next(0, 2), EnemyType.Shooter, rnd))
                Else
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 32, 2 + rnd.Next(0, 2), EnemyType.Kamikaze, rnd))
                End If
            Else
                ' higher levels: more special types
                If choice < 35 Then
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 36, 3 + rnd.Next(0, 3), EnemyType.Flocker, rnd))
                ElseIf choice < 65 Then
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 28, 3 + rnd.Next(0, 3), EnemyType.Shooter, rnd))
                ElseIf choice < 85 Then
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 32, 3 + rnd.Next(0, 2), EnemyType.Kamikaze, rnd))
                Else
                    enemies.Add(New Enemy(rnd.Next(16, ClientSize.Width - 48), -40, 40, 1 + rnd.Next(0, 1), EnemyType.Sniper, rnd))
                End If
            End If
        End Sub

        ''' <summary>
        ''' A kill drops something 14% of the time. Of those drops, 45% are RapidFire, 30% Shield
        ''' and 25% Health, and the 24-pixel pickup is centered on the enemy's center.
        ''' </summary>
        Private Sub TrySpawnPowerup(cx As Integer, cy As Integer)
            ' chance to drop
            Dim dropChance = 0.14
            If rnd.NextDouble() < dropChance Then
                ' choose random type
                Dim ty = rnd.Next(0, 100)
                Dim t As PowerUpType = PowerUpType.RapidFire
                If ty < 45 Then
                    t = PowerUpType.RapidFire
                ElseIf ty < 75 Then
                    t = PowerUpType.Shield
                Else
                    t = PowerUpType.Health
                End If
                powerups.Add(New PowerUp(cx - 10, cy - 10, t))
            End If
        End Sub

        ''' <summary>
        ''' RapidFire time stacks without limit, Shield adds 2 up to 4, and Health adds 1 up to 6
        ''' lives.
        ''' </summary>
        Private Sub ApplyPowerup(t As PowerUpType)
            Select Case t
                Case PowerUpType.RapidFire
                    rapidFireTicksLeft += 600 ' ~10s at 60 fps
                Case PowerUpType.Shield
                    playerShield = Math.Min(4, playerShield + 2)
                Case PowerUpType.Health
                    playerLives = Math.Min(6, playerLives + 1)
            End Select
        End Sub

        '============================
        '   PAINT EVENT
        '============================
        Private Sub GameForm_Paint(sender As Object, e As PaintEventArgs)
            ' Drawing order sets layering: stars, player, bullets, enemies, boss, powerups, HUD,
            ' then overlays. Everything is drawn from current field values, and nothing is changed
            ' here.
            Dim g = e.Graphics

            ' background
            g.Clear(Color.Black)

            ' draw stars (simple parallax)
            For Each st In stars
                ' Faster stars are drawn more opaque. Alpha is 50 + speed * 60, giving 74, 110 and
                ' 182 for the three layers.
                Dim shade = CInt(Math.Min(255.0F, 50.0F + st.Speed * 60.0F))
                Using sb As New SolidBrush(Color.FromArgb(shade, 255, 255, 255))
                    g.FillRectangle(sb, st.X, st.Y, st.Size, st.Size)
                End Using
            Next

            ' player (triangletop + base)
            DrawPlayer(g, playerX, playerY, playerSize, playerShield)

            ' player bullets
            For Each b In bullets
                g.FillRectangle(Brushes.LightYellow, b.X, b.Y, b.W, b.H)
            Next

            ' enemy bullets
            For Each eb In enemyBullets
                g.FillRectangle(Brushes.OrangeRed, eb.X, eb.Y, eb.W, eb.H)
            Next

            ' enemies
            For Each en In enemies
                DrawEnemy(g, en)
            Next

            ' boss
            If activeBoss IsNot Nothing Then DrawBoss(g, activeBoss)

            ' powerups
            For Each pu In powerups
                DrawPowerup(g, pu)
            Next

            ' HUD
            Using f As New Font("Consolas", 12)
                ' The HUD font is created and disposed on every repaint.
                g.DrawString($"Score: {score}   Level: {level}   Lives: {playerLives}   Shield: {playerShield}", f, Brushes.White, 6, 6)
            End Using

            ' pause / gameover overlays
            If paused Then
                Using f As New Font("Arial", 28, FontStyle.Bold)
                    Dim txt = "PAUSED"
                    Dim sz = g.MeasureString(txt, f)
                    ' MeasureString returns the text size, so subtracting it from the client size
                    ' and halving centers the text on screen.
                    g.DrawString(txt, f, Brushes.Orange, (ClientSize.Width - sz.Width) / 2, (ClientSize.Height - sz.Height) / 2)
                End Using
            End If
            If gameOver Then
                Using f As New Font("Arial", 24, FontStyle.Bold)
                    Dim txt = "GAME OVER - Press R to restart"
                    Dim sz = g.MeasureString(txt, f)
                    g.DrawString(txt, f, Brushes.Red, (ClientSize.Width - sz.Width) / 2, (ClientSize.Height - sz.Height) / 2)
                End Using
            End If
        End Sub

        '============================
        '   DRAW FUNCTIONS
        '============================

        Private Sub DrawPlayer(g As Graphics, x As Integer, y As Integer, size As Integer, shield As Integer)
            ' A triangle with its apex at the top center and its base at half height, plus a 20 x
            ' 13 body below it. At size 40 the body is inset 10 pixels from the left.
            Dim half = size \ 2
            Dim triangle = {
                New Point(x + half, y),
                New Point(x + size, y + half),
                New Point(x, y + half)
            }
            g.FillPolygon(Brushes.LightBlue, triangle)
            ' small base rectangle
            g.FillRectangle(Brushes.SteelBlue, x + size \ 4, y + half, size - half, size \ 3)

            ' cockpit
            Dim cockpit = {
                New Point(x + half, y + half),
                New Point(x + size + half - 6, y + half),
                New Point(x + half, y + half)
            }
            g.FillPolygon(Brushes.SlateGray, cockpit)

            ' shield visual
            If shield > 0 Then
                Using p As New Pen(Color.Cyan, 3)
                    ' The shield ring extends 6 pixels beyond the player square on every side and
                    ' is drawn only while at least one shield point remains.
                    g.DrawEllipse(p, x - 6, y - 6, size + 12, size + 12)
                End Using
            End If
        End Sub

        Private Sub DrawEnemy(g As Graphics, en As Enemy)
            ' Each type gets its own shape and colors on the same Size square. The Kamikaze
            ' triangle points upward inside that square.
            Dim r As New Rectangle(en.X, en.Y, en.Size, en.Size)
            Select Case en.Type
                Case EnemyType.Flocker
                    g.FillEllipse(Brushes.Crimson, r)
                    g.DrawEllipse(Pens.DarkRed, r)
                Case EnemyType.Shooter
                    g.FillRectangle(Brushes.Gold, r)
                    g.DrawRectangle(Pens.Orange, r)
                Case EnemyType.Tanker
                    g.FillEllipse(Brushes.DarkMagenta, r)
                    g.DrawEllipse(Pens.Purple, r)
                Case EnemyType.Kamikaze
                    g.FillPolygon(Brushes.Orange, New Point() {New Point(en.X + en.Size \ 2, en.Y), New Point(en.X + en.Size, en.Y + en.Size), New Point(en.X, en.Y + en.Size)})
                    g.DrawPolygon(Pens.DarkOrange, New Point() {New Point(en.X + en.Size \ 2, en.Y), New Point(en.X + en.Size, en.Y + en.Size), New Point(en.X, en.Y + en.Size)})
                Case EnemyType.Sniper
                    g.FillRectangle(Brushes.LightGreen, r)
                    g.DrawRectangle(Pens.DarkGreen, r)
                Case EnemyType.Orbiter
                    g.FillEllipse(Brushes.CadetBlue, r)
                    g.DrawEllipse(Pens.Teal, r)
            End Select

            ' health bar
            If en.MaxHealth > 0 Then
                Dim w = en.Size
                ' The red fill is the health fraction of the full width. For example, a Flocker at
                ' 8 of 16 health shows 18 of 36 pixels.
                Dim p = CSng(en.Health) / CSng(en.MaxHealth)
                g.FillRectangle(Brushes.Red, en.X, en.Y - 6, CInt(w * p), 4)
                g.DrawRectangle(Pens.White, en.X, en.Y - 6, w, 4)
            End If
        End Sub

        Private Sub DrawBoss(g As Graphics, b As Boss)
            Dim r As New Rectangle(b.X, b.Y, b.Size, b.Size)
            g.FillRectangle(Brushes.DimGray, r)
            g.DrawRectangle(Pens.Black, r)
            Using f = New Font("Consolas", 12, FontStyle.Bold)
                g.DrawString("BOSS", f, Brushes.Red, b.X + 8, b.Y + 8)
                g.DrawString("Phase: " & b.Phase.ToString(), SystemFonts.DefaultFont, Brushes.White, b.X + 8, b.Y + 28)
            End Using

            ' health bar
            Dim w = b.Size
            ' Drawn 12 pixels above the boss. This assumes MaxHealth is above zero, which the
            ' spawn formula always gives.
            Dim perc = CSng(b.Health) / CSng(b.MaxHealth)
            g.FillRectangle(Brushes.Red, b.X, b.Y - 12, CInt(w * perc), 10)
            g.DrawRectangle(Pens.White, b.X, b.Y - 12, w, 10)
        End Sub

        Private Sub DrawPowerup(g As Graphics, p As PowerUp)
            ' The letter marks the type: R for rapid fire, S for shield, H for health.
            Dim r As New Rectangle(p.X, p.Y, p.W, p.H)
            Select Case p.Type
                Case PowerUpType.RapidFire
                    g.FillEllipse(Brushes.LimeGreen, r)
                    g.DrawEllipse(Pens.Green, r)
                    g.DrawString("R", SystemFonts.DefaultFont, Brushes.Black, p.X + 6, p.Y + 4)
                Case PowerUpType.Shield
                    g.FillEllipse(Brushes.DeepSkyBlue, r)
                    g.DrawEllipse(Pens.Blue, r)
                    g.DrawString("S", SystemFonts.DefaultFont, Brushes.Black, p.X + 6, p.Y + 4)
                Case PowerUpType.Health
                    g.FillEllipse(Brushes.HotPink, r)
                    g.DrawEllipse(Pens.DarkRed, r)
                    g.DrawString("H", SystemFonts.DefaultFont, Brushes.Black, p.X + 6, p.Y + 4)
            End Select
        End Sub

        ' small rectangle intersection helper
        Private Function RectIntersect(ax As Integer, ay As Integer, aw As Integer, ah As Integer,
                               bx As Integer, by As Integer, bw As Integer, bh As Integer) As Boolean
            ' The test is inclusive, so rectangles that only touch count as hitting. For example,
            ' A at x 0 with width 10 against B at x 10 gives 10 >= 10, which is true.
            Return ax + aw >= bx AndAlso ax <= bx + bw AndAlso ay + ah >= by AndAlso ay <= by + bh
        End Function

    End Class

    '============================
    '   STAR (for background)
    '============================
    Public Class Star
        ''' <summary>
        ''' X is an Integer but Y is a Single, so fractional speeds such as 0.4 accumulate over
        ''' ticks and draw as whole-pixel steps.
        ''' </summary>
        Public Property X As Integer
        Public Property Y As Single
        Public Property Size As Integer
        Public Property Speed As Single

        Public Sub New(x As Integer, y As Integer, size As Integer, speed As Single)
            Me.X = x : Me.Y = y : Me.Size = size : Me.Speed = speed
        End Sub
    End Class

    '============================
    '   ENEMY TYPES / CLASS
    '============================
    Public Enum EnemyType
        Flocker
        Shooter
        Tanker
        Kamikaze
        Sniper
        Orbiter
    End Enum

    ''' <summary>
    ''' A bullet moves by Vx and Vy every tick. The constructor sets only the vertical speed, so
    ''' callers assign Vx, size or Damage afterwards when needed.
    ''' </summary>
    Public Class Bullet
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Vx As Integer
        Public Property Vy As Integer
        Public Property W As Integer = 8
        Public Property H As Integer = 12
        Public Property Damage As Integer = 4

        Public Sub New(x As Integer, y As Integer, vy As Integer)
            Me.X = x : Me.Y = y : Me.Vy = vy : Me.Vx = 0
        End Sub
    End Class

    ''' <summary>
    ''' The constructor fixes health, score and shooting stats by type. Update moves the enemy,
    ''' while GameForm rolls ShootProbability and fires shots at ShotSpeed.
    ''' </summary>
    Public Class Enemy
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Size As Integer
        Public Property Speed As Integer
        Public Property Type As EnemyType
        Public Property Seed As Integer
        Public Property Health As Integer
        Public Property MaxHealth As Integer
        Public Property ScoreValue As Integer
        Public Property CanShoot As Boolean = False
        Public Property ShootProbability As Double = 0.01
        Public Property ShotSpeed As Double = 3.5

        ''' <summary>
        ''' The current orbit angle in radians. Only the Orbiter case advances it.
        ''' </summary>
        Private angle As Double = 0 ' used for orbiter

        Private orbitCenterX As Integer = 0
        Private orbitCenterY As Integer = 0
        Private orbitRadius As Integer = 40

        Public Sub New(x As Integer, y As Integer, size As Integer, speed As Integer, t As EnemyType, r As Random)
            ' Seed offsets the sine-based sway so enemies of the same type drift out of step.
            ' Without a Random, it falls back to the low 16 bits of TickCount.
            Me.X = x : Me.Y = y : Me.Size = size : Me.Speed = speed : Me.Type = t : Me.Seed = If(r IsNot Nothing, r.Next(0, 1000), Environment.TickCount And 65535)
            ' set type-specific properties
            Select Case t
                Case EnemyType.Flocker
                    MaxHealth = 16 : Health = MaxHealth : ScoreValue = 15
                    CanShoot = False
                    ShootProbability = 0
                    ShotSpeed = 3
                Case EnemyType.Shooter
                    MaxHealth = 12 : Health = MaxHealth : ScoreValue = 25
                    CanShoot = True
                    ShootProbability = 0.02
                    ShotSpeed = 3.8
                Case EnemyType.Tanker
                    MaxHealth = 36 : Health = MaxHealth : ScoreValue = 50
                    CanShoot = False
                    ShootProbability = 0
                    ShotSpeed = 2.5
                Case EnemyType.Kamikaze
                    MaxHealth = 20 : Health = MaxHealth : ScoreValue = 30
                    CanShoot = False
                    ShootProbability = 0
                    ShotSpeed = 3
                Case EnemyType.Sniper
                    MaxHealth = 16 : Health = MaxHealth : ScoreValue = 40
                    CanShoot = True
                    ShootProbability = 0.008
                    ShotSpeed = 5.5
                Case EnemyType.Orbiter
                    MaxHealth = 20 : Health = MaxHealth : ScoreValue = 35
                    CanShoot = False
                    ShootProbability = 0
                    ShotSpeed = 3
                    ' For orbiter, initialize the orbit center
                    orbitCenterX = x
                    orbitCenterY = y + 40
                    ' The orbit radius is 24, 32 or 40 pixels, and the starting angle is random.
                    orbitRadius = 24 + (r.Next(0, 3) * 8)
                    Me.angle = r.NextDouble() * Math.PI * 2
            End Select
        End Sub

        ''' <summary>
        ''' Moves the enemy one tick according to its type, then limits how far it may drift
        ''' sideways. GameForm removes it later once it is off-screen.
        ''' </summary>
        Public Sub Update(bounds As Size, playerX As Integer, playerY As Integer, r As Random)
            Select Case Type
                Case EnemyType.Flocker
                    ' loose horizontal drift & down movement with small sinusoid for alive look
                    Dim dx = playerX - (X + Size \ 2)
                    ' Steps toward playerX, which is the player's left edge, by |dx| \ 10 + 1
                    ' pixels capped at 3. For example, dx 25 gives 3 and dx 5 gives 1. The
                    ' vertical sine term adds -2..2 to Speed.
                    X += Math.Sign(dx) * Math.Min(3, Math.Abs(dx) \ 10 + 1)
                    Y += Speed + CInt(Math.Sin((Seed + Y) / 18.0) * 2)
                Case EnemyType.Shooter
                    X += CInt(Math.Sin((Y + Seed) / 14.0) * 4)
                    Y += Speed
                Case EnemyType.Tanker
                    Y += Speed ' straight down
                Case EnemyType.Kamikaze
                    ' dive toward player
                    Dim dx = (playerX + 20) - (X + Size \ 2)
                    Dim dy = (playerY + 20) - (Y + Size \ 2)
                    Dim dist = Math.Sqrt(dx * dx + dy * dy)
                    If dist <> 0 Then
                        ' Moves Speed + 3 pixels along the unit vector to playerX + 20, playerY +
                        ' 20, which is the center of the 40-pixel player, so it homes in
                        ' continuously.
                        X += CInt(dx / dist * (Speed + 3))
                        Y += CInt(dy / dist * (Speed + 3))
                    Else
                        Y += Speed
                    End If
                ' A Sniper descends max(1, Speed - 1) pixels per tick and edges toward the
                ' player's X by 1 or 2 pixels.
                Case EnemyType.Sniper
                    ' sniper has a slower descent (shooting is handled in GameForm)
                    Y += Math.Max(1, Speed - 1)
                    ' minor sway
                    X += Math.Sign(playerX - X) * Math.Min(2, Math.Abs(playerX - X) \ 20 + 1)
                Case EnemyType.Orbiter
                    ' orbit movement
                    angle += 0.06
                    ' At 0.06 radian per tick, a full orbit takes about 105 ticks. The center
                    ' itself sinks 1 pixel per tick, so the path is a downward spiral.
                    X = orbitCenterX + CInt(Math.Cos(angle) * orbitRadius)
                    Y = orbitCenterY + CInt(Math.Sin(angle) * orbitRadius)
                    ' keep the orbit moving downward slowly
                    orbitCenterY += 1
            End Select

            ' keep within reasonable x range for lifetime
            If X < -200 Then X = -200
            ' Clamps X to 200 pixels beyond either edge. GameForm removes enemies only 120 pixels
            ' past the sides, so a clamped enemy is still removed.
            If X + Size > bounds.Width + 200 Then X = bounds.Width + 200 - Size
        End Sub
    End Class

    '============================
    '   BOSS CLASS (3 phases)
    '============================
    Public Class Boss
        ''' <summary>
        ''' The boss is treated as a Size x Size square for both drawing and collisions.
        ''' </summary>
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Size As Integer
        Public Property MaxHealth As Integer
        Public Property Health As Integer
        Public Property Speed As Integer
        Public Property ScoreValue As Integer

        ' firing
        Private fireCooldown As Integer = 0
        ''' <summary>
        ''' Update overwrites this every tick from the current phase. It starts at the phase 1
        ''' value.
        ''' </summary>
        Private fireRate As Integer = 90 ' frames between sets
        Public Property FireCount As Integer = 5

        Private rnd As Random

        Public Property Phase As Integer = 1

        ''' <summary>
        ''' fireCooldown starts full, so the first volley comes 90 ticks after the boss appears.
        ''' </summary>
        Public Sub New(x As Integer, y As Integer, sizeX As Integer, sizeY As Integer, maxHealth As Integer, r As Random)
            Me.X = x : Me.Y = y : Me.Size = sizeX
            Me.MaxHealth = maxHealth : Me.Health = maxHealth
            Me.Speed = 2 : Me.ScoreValue = 1000
            fireCooldown = fireRate
            FireCount = 5
            ' The stored Random is kept for fallback, while Update uses the Random passed by the
            ' caller.
            rnd = If(r IsNot Nothing, r, New Random())
        End Sub

        Public Sub Update(bounds As Size, playerX As Integer, playerY As Integer, r As Random)
            ' sway and descend a bit for aliveness
            Dim centerX = bounds.Width \ 2 - Size \ 2
            ' The target X swings up to 140 pixels either side of center on a slow sine of time
            ' plus Y. The boss chases it by |dx| \ 6 + 1 pixels, capped at 4 per tick.
            Dim tx = centerX + CInt(Math.Sin((Y + Environment.TickCount) / 700.0) * 140)
            Dim dx = tx - X
            X += Math.Sign(dx) * Math.Min(4, Math.Abs(dx) \ 6 + 1)

            ' Entry moves 3 pixels per tick, so from Y -240 the boss reaches Y 30 in 90 ticks.
            If Y < 30 Then
                Y += 3
            Else
                ' The dive chance per tick is 0.006 in phase 1, 0.008 in phase 2 and 0.010 in
                ' phase 3. Each dive adds 12 pixels, so the boss creeps lower over the fight.
                If r.NextDouble() < 0.004 + Phase * 0.002 Then
                    ' occasionally dive
                    Y += 12
                Else
                    ' CInt of a sine can only give -1, 0 or 1. This is a small vertical jitter.
                    Y += CInt(Math.Sin(Environment.TickCount / 400.0))
                End If
            End If

            ' The cooldown counts down here, so GameTick must call Update before reading CanFire.
            If fireCooldown > 0 Then fireCooldown -= 1
            ' fire pace and count depend on phase
            Select Case Phase
                Case 1
                    fireRate = 90
                    FireCount = 5
                Case 2
                    fireRate = 60
                    FireCount = 7
                Case 3
                    fireRate = 36
                    FireCount = 10
            End Select
        End Sub

        Public ReadOnly Property CanFire As Boolean
            Get
                ' Becomes true once the countdown has reached zero. GameTick then fires a volley
                ' and calls TriggerFireCooldown to restart it.
                Return fireCooldown <= 0
            End Get
        End Property

        Public Sub TriggerFireCooldown()
            fireCooldown = fireRate
        End Sub

        ' switch phase if health thresholds crossed
        Public Sub CheckPhase()
            Dim newP = 1
            ' Phase 2 starts below 70% health and phase 3 below 35%. With 1120 max health, that is
            ' below 784 and below 392. Health only falls, so the phase only advances.
            Dim percent = CSng(Health) / CSng(MaxHealth)
            If percent < 0.35 Then
                newP = 3
            ElseIf percent < 0.7 Then
                newP = 2
            Else
                newP = 1
            End If
            If newP <> Phase Then Phase = newP
        End Sub
    End Class

    '============================
    '   POWERUPS
    '============================
    Public Enum PowerUpType
        RapidFire
        Shield
        Health
    End Enum

    Public Class PowerUp
        Public Property X As Integer
        Public Property Y As Integer
        Public Property W As Integer = 24
        Public Property H As Integer = 24
        Public Property Type As PowerUpType

        Public Sub New(x As Integer, y As Integer, Optional t As PowerUpType = PowerUpType.RapidFire)
            Me.X = x : Me.Y = y
            Me.Type = t
        End Sub
    End Class

End Module
