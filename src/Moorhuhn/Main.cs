/*
 * Runs a timed tap-to-shoot round on a form that draws everything into an off-screen bitmap and
 * copies it to the screen in one step. Timers drive play: one animates, moves and spawns birds,
 * one counts down the round, a pair shows a bonus target and then hides it, and one raises the
 * bird speed. The tap handler reads and changes the same fields the timers use (score text, bullet
 * count, bird list, bonus visibility). Each paint draws from that state and switches to the
 * game-over screen once the countdown clears the running flag. Sound preloads WAV data from
 * embedded resources and plays it from memory.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.IO;

namespace MoorHuhn
{
/// <summary>
/// All game state lives in instance fields. The constructor loads every image, rectangle and sound
/// before it enables the timers, and the handlers assume none of them is null.
/// </summary>
public class Main : System.Windows.Forms.Form
{
    private System.Windows.Forms.MainMenu mainMenu1;
    /// <summary>
    /// timer1 advances bird frames and positions and spawns birds. It is the only timer without an
    /// explicit interval, so it runs at the timer's default rate.
    /// </summary>
    private System.Windows.Forms.Timer timer1;
    /// <summary>
    /// Counts the round down once per second and stops itself when time runs out.
    /// </summary>
    private System.Windows.Forms.Timer timer2;
    /// <summary>
    /// Every four seconds it places the bonus target at a random spot and starts timer4.
    /// </summary>
    private System.Windows.Forms.Timer timer3;
    /// <summary>
    /// Used as a one-shot: it hides the bonus target on its first tick and disables itself, so the
    /// target stays visible for one second.
    /// </summary>
    private System.Windows.Forms.Timer timer4;
    private System.Windows.Forms.Timer timer5;

    private Image scoreText;
    private Image timeText;
    private Image ammoImage;
    private Image colonImage;
    private Image frontImage;
    private Image gameOverImage;
    private Image scGameOverImage;
    private Image HiScoreImage;
    private Image retryGameOverImage;
    private Image quitGameOverImage;
    private Image moorFrontImage;

    private Rectangle frontImageRect;
    private Rectangle scoreTextRect;
    private Rectangle timeTextRect;
    private Rectangle ammoImageRect;
    private Rectangle bulletCountRect;
    private Rectangle colonImageRect;
    private Rectangle gameOverImageRect;
    private Rectangle scGameOverImageRect;
    private Rectangle HiScoreImageRect;
    private Rectangle retryGameOverImageRect;
    private Rectangle quitGameOverImageRect;
    private Rectangle moorFrontImageRect;
    private Rectangle introImageRect;

    private Image background1;

    private Sound backgroundSound;
    private Sound shotSound;
    private Sound reloadSound;
    private Sound emptySound;
    private Sound beepSound;

    public static int width;
    public static int height;

    private string applicationDirectory;
    private int highScoreValue;
    /// <summary>
    /// Always a zero-padded five-digit string, so each character can index a digit image. Additions
    /// convert it to int and format it back with D5.
    /// </summary>
    private string score;
    private int bullets;
    /// <summary>
    /// Three characters: one minute digit followed by two second digits, for example "259" for
    /// 2:59.
    /// </summary>
    private string time;
    private int time_seconds;
    private bool running;
    private int frontY;
    private int frontX;
    /// <summary>
    /// Makes the next paint play the blocking intro countdown once. A retry sets it again.
    /// </summary>
    private bool justStarted;
    private bool showFront;
    /// <summary>
    /// Counts timer1 ticks between bird spawns.
    /// </summary>
    private int tick;
    private List<MoorHuhn> moorHuehner;
    private Rectangle mouseClick;
    private ImageAttributes transparentWhite;
    
    protected override void Dispose(bool disposing)
    {
        if( disposing )
        {
            if(components != null)
            {
                components.Dispose();
            }
        }
        base.Dispose(disposing);
    }
    
    /// <summary>
    /// Wires the five timers and the form events. Intervals are in milliseconds: the countdown and
    /// the bonus-hide timer use 1000, the bonus placement uses 4000 and the speed increase uses
    /// 20000. The form is laid out at 480×800 with DPI scaling and opens maximized.
    /// </summary>
    private void InitializeComponent()
    {
        this.mainMenu1 = new System.Windows.Forms.MainMenu();
        this.timer1 = new System.Windows.Forms.Timer();
        this.timer2 = new System.Windows.Forms.Timer();
        this.timer3 = new System.Windows.Forms.Timer();
        this.timer4 = new System.Windows.Forms.Timer();
        this.timer5 = new System.Windows.Forms.Timer();
        this.SuspendLayout();
        // 
        // timer1
        // 
        this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
        // 
        // timer2
        // 
        this.timer2.Interval = 1000;
        this.timer2.Tick += new System.EventHandler(this.timer2_Tick);
        // 
        // timer3
        // 
        this.timer3.Interval = 4000;
        this.timer3.Tick += new System.EventHandler(this.timer3_Tick);
        // 
        // timer4
        // 
        this.timer4.Interval = 1000;
        this.timer4.Tick += new System.EventHandler(this.timer4_Tick);
        // 
        // timer5
        // 
        this.timer5.Interval = 20000;
        this.timer5.Tick += new System.EventHandler(this.timer5_Tick);
        // 
        // Main
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
        this.ClientSize = new System.Drawing.Size(480, 800);
        this.Location = new System.Drawing.Point(0, 0);
        this.Name = "Main";
        this.Text = "MoorHuhn";
        this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
        this.Paint += new System.Windows.Forms.PaintEventHandler(this.Main_Paint);
        this.LostFocus += new System.EventHandler(this.Main_LostFocus);
        this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.Main_MouseDown);
        this.ResumeLayout(false);
    }
    
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Eleven frames per direction. Frames 0–9 loop while a bird flies and frame 10 is shown once
    /// it is hit. The K arrays hold the variant drawn when a bird's klein flag is set.
    /// </summary>
    private Image[] chickenImagesL = new Image[11];
    private Image[] chickenImagesR = new Image[11];
    private Image[] chickenImagesLK = new Image[11];
    private Image[] chickenImagesRK = new Image[11];
    /// <summary>
    /// Digit images for 0–9, indexed directly by the numeric value of a character in score or time.
    /// </summary>
    private Image[] scoreImages = new Image[10];
    private Image[] bulletImages = new Image[10];
    /// <summary>
    /// Only slots 1 to 3 are loaded, so index 0 stays null.
    /// </summary>
    private Image[] introImages = new Image[4];
    private Rectangle[] scoreRect = new Rectangle[5];
    private Rectangle[] gameOverScoreRect = new Rectangle[5];
    private Rectangle[] timeRect = new Rectangle[4];
    public int upDownSpeed = 3;
    public int rightLeftSpeed = 10;
    private string highScoreFile = "highscore.bin";
    /// <summary>
    /// Bird sprites are 49×77, and timer1 uses that height as the distance past the top edge.
    /// </summary>
    private Rectangle chickenRect = new Rectangle(0, 0, 49, 77);
    /// <summary>
    /// Created on the first paint at client size, then reused for every frame.
    /// </summary>
    private Bitmap backBuffer = null;
    private Random random = new Random();

    public Main()
    {
        InitializeComponent();
        justStarted = true;
        score = "00000";
        time = "300";
        bullets = 5;
        running = true;
        showFront = false;
        time_seconds = 180;
        frontX = 0;
        frontY = 0;

        Assembly assembly = Assembly.GetExecutingAssembly();

        for (int i = 0; i < 11; i++)
        {
            // Resource names are built from the prefix and the loop index, so each frame must
            // exist as an embedded GIF under that exact name or the constructor fails.
            chickenImagesL[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.huhnl" + i + ".gif"));
        }
        for (int i = 0; i < 11; i++)
        {
            chickenImagesR[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.huhnr" + i + ".gif"));
        }
        for (int i = 0; i < 11; i++)
        {
            chickenImagesLK[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.huhnlk" + i + ".gif"));
        }
        for (int i = 0; i < 11; i++)
        {
            chickenImagesRK[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.huhnrk" + i + ".gif"));
        }
        for (int i = 0; i < 10; i++)
        {
            scoreImages[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.z" + i + ".gif"));
        }
        for (int i = 0; i < 10; i++)
        {
            bulletImages[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.big" + i + ".gif"));
        }
        for (int i = 1; i < 4; i++)
        {
            introImages[i] = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.intro" + i + ".gif"));
        }

        frontImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.moor_front.gif"));
        scoreText = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.score.gif"));
        timeText = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.time.gif"));
        ammoImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.ammo1.gif"));
        gameOverImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.game_over.gif"));
        scGameOverImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.score_GO.gif"));
        HiScoreImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.highscore.gif"));
        retryGameOverImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.go_retry.gif"));
        quitGameOverImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.go_quit.gif"));
        colonImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.dp.gif"));
        moorFrontImage = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.moor_front.gif"));

        // Takes the folder of the running module so the high score file can be found next to the
        // executable.
        string modulePath = assembly.GetModules()[0].FullyQualifiedName;
        applicationDirectory = Path.GetDirectoryName(modulePath);
        // Adds a trailing backslash so the file name can be appended with plain string
        // concatenation.
        if (!applicationDirectory.EndsWith("\\"))
        {
            applicationDirectory += "\\";
        }
        LoadHighScore();

        // All layout rectangles are computed once from the form size at this point. A later resize
        // does not move them.
        scoreTextRect = new Rectangle(Width - 30, 0, 30, 77);
        timeTextRect = new Rectangle(Width - 50, 0, 30, 77);
        ammoImageRect = new Rectangle(0, Height - 105, 69, 100);
        gameOverImageRect = new Rectangle(Width / 2 + 70, Height / 2 - 150, 61, 305);
        introImageRect = new Rectangle(Width / 2 - 40, Height / 2 - 70, 269, 189);
        scGameOverImageRect = new Rectangle(Width / 2 + 10, Height / 2 - 190, 38, 185);
        HiScoreImageRect = new Rectangle(Width - 60, Height / 2 - 150, 61, 305);
        retryGameOverImageRect = new Rectangle(Width / 2 - 90, Height / 2 - 92, 38, 185);
        quitGameOverImageRect = new Rectangle(Width / 2 - 150, Height / 2 - 92, 38, 185);
        bulletCountRect = new Rectangle(0, Height - 145, 69, 100);
        moorFrontImageRect = new Rectangle(frontX, frontY, 30, 35);
        colonImageRect = new Rectangle(Width - 50, 90, 30, 20);

        for (int i = 0; i < 5; i++)
        {
            scoreRect[i] = new Rectangle(Width - 30, 90 + 20 * i, 30, 20);
        }
        for (int i = 0; i < 5; i++)
        {
            gameOverScoreRect[i] = new Rectangle(Width / 2 - 10, 380 + 35 * i, 69, 100);
        }
        timeRect[0] = new Rectangle(Width - 50, 70, 30, 20);
        timeRect[1] = new Rectangle(Width - 50, 110, 30, 20);
        timeRect[2] = new Rectangle(Width - 50, 130, 30, 20);

        frontImageRect = new Rectangle(frontX, frontY, 30, 25);
        background1 = new Bitmap(assembly.GetManifestResourceStream("MoorHuhn.bg1.gif"));
        // chickenRect's position is set here, but birds are drawn from each bird's own rect.
        chickenRect.X = Width / 2;
        chickenRect.Y = Height - 50;

        // The color key makes pure white pixels skip drawing, which gives the GIF sprites their
        // transparent background.
        transparentWhite = new ImageAttributes();
        transparentWhite.SetColorKey(Color.White, Color.White);

        // Copies the form size into static fields so it can be read without a reference to this
        // form.
        width = Width;
        height = Height;

        moorHuehner = new List<MoorHuhn>();
        // Starts the round with one bird. timer1 adds the rest.
        moorHuehner.Add(new MoorHuhn());
        tick = 0;

        shotSound = new Sound(assembly.GetManifestResourceStream("MoorHuhn.schuss2.wav"));
        reloadSound = new Sound(assembly.GetManifestResourceStream("MoorHuhn.reload.wav"));
        emptySound = new Sound(assembly.GetManifestResourceStream("MoorHuhn.empty.wav"));
        beepSound = new Sound(assembly.GetManifestResourceStream("MoorHuhn.beep.wav"));

        // The timers only tick through the message loop, so nothing fires before Application.Run
        // starts. timer4 is left off because timer3 turns it on.
        timer1.Enabled = true;
        timer2.Enabled = true;
        timer3.Enabled = true;
        timer5.Enabled = true;
    }

    /// <summary>
    /// Leaving this empty stops the form from erasing itself before each paint. Because the back
    /// buffer covers the whole client area, this avoids flicker.
    /// </summary>
    protected override void OnPaintBackground(PaintEventArgs pevent)
    {
    }

    /// <summary>
    /// The source rectangle starts at 0,0 and has the destination's size, so images are drawn
    /// unscaled. Any part of an image larger than rect is cropped.
    /// </summary>
    private void DrawTransparent(Graphics g, Image image, Rectangle rect)
    {
        g.DrawImage(image, rect, 0, 0, rect.Width, rect.Height, GraphicsUnit.Pixel, transparentWhite);
    }

    /// <summary>
    /// Redraws the background plus one intro image, pushes it to the screen and then blocks the UI
    /// thread for a second. During that second no timer ticks and no tap is handled.
    /// </summary>
    private void ShowIntroImage(Graphics g, Graphics target, int index)
    {
        g.Clear(Color.Blue);
        g.DrawImage(background1, 0, 0);
        DrawTransparent(g, introImages[index], introImageRect);
        target.DrawImage(backBuffer, 0, 0);
        beepSound.Play();
        Thread.Sleep(1000);
    }

    private void Main_Paint(object sender, PaintEventArgs e)
    {
        if (backBuffer == null)
        {
            backBuffer = new Bitmap(ClientSize.Width, ClientSize.Height);
        }

        using (Graphics g = Graphics.FromImage(backBuffer))
        {
            g.Clear(Color.Blue);
            g.DrawImage(background1, 0, 0);

            // Plays the intro countdown 3, 2, 1 inside the paint handler, which blocks for about
            // three seconds. The flag is cleared afterwards, so later paints skip it.
            if (justStarted)
            {
                DrawTransparent(g, introImages[3], introImageRect);
                e.Graphics.DrawImage(backBuffer, 0, 0);
                beepSound.Play();
                Thread.Sleep(1000);
                ShowIntroImage(g, e.Graphics, 2);
                ShowIntroImage(g, e.Graphics, 1);
                beepSound.Play();
                beepSound.Play();
                beepSound.Play();
                justStarted = false;
            }

            if (running)
            {
                DrawTransparent(g, scoreText, scoreTextRect);
                DrawTransparent(g, timeText, timeTextRect);
                DrawTransparent(g, ammoImage, ammoImageRect);
                DrawTransparent(g, colonImage, colonImageRect);
                for (int i = 0; i < 5; i++)
                {
                    // Each character of score is converted to its digit and used as an array
                    // index. For example, "00120" draws the images for 0, 0, 1, 2 and 0 top to
                    // bottom.
                    DrawTransparent(g, scoreImages[Convert.ToInt32(score.Substring(i, 1))], scoreRect[i]);
                }
                for (int i = 0; i < 3; i++)
                {
                    DrawTransparent(g, scoreImages[Convert.ToInt32(time.Substring(i, 1))], timeRect[i]);
                }
                // bullets is used as an index into the ten digit images, so the tap handler keeps
                // it between 0 and 5.
                DrawTransparent(g, bulletImages[bullets], bulletCountRect);

                if (showFront)
                {
                    DrawTransparent(g, frontImage, frontImageRect);
                }

                foreach (MoorHuhn huhn in moorHuehner)
                {
                    Image image;
                    // direction 0 uses the L frame sets and any other value uses the R sets.
                    if (huhn.direction == 0)
                    {
                        image = huhn.klein ? chickenImagesLK[huhn.actualImage] : chickenImagesL[huhn.actualImage];
                    }
                    else
                    {
                        image = huhn.klein ? chickenImagesRK[huhn.actualImage] : chickenImagesR[huhn.actualImage];
                    }
                    DrawTransparent(g, image, huhn.rect);
                }
            }
            else
            {
                // Game-over screen. The score is drawn with the larger digit images at
                // gameOverScoreRect.
                DrawTransparent(g, gameOverImage, gameOverImageRect);
                DrawTransparent(g, scGameOverImage, scGameOverImageRect);
                DrawTransparent(g, retryGameOverImage, retryGameOverImageRect);
                DrawTransparent(g, quitGameOverImage, quitGameOverImageRect);
                for (int i = 0; i < 5; i++)
                {
                    DrawTransparent(g, bulletImages[Convert.ToInt32(score.Substring(i, 1))], gameOverScoreRect[i]);
                }
                // The high score image is drawn when the score reaches the stored high score.
                if (Convert.ToInt32(score) >= highScoreValue)
                {
                    DrawTransparent(g, HiScoreImage, HiScoreImageRect);
                }
                // Requests another paint right away, so the game-over screen keeps repainting
                // while timer1 is disabled.
                Invalidate();
                timer1.Enabled = false;
            }
        }

        e.Graphics.DrawImage(backBuffer, 0, 0);
    }

    private void timer1_Tick(object sender, EventArgs e)
    {
        for (int i = 0; i < moorHuehner.Count; i++)
        {
            MoorHuhn huhn = moorHuehner[i];

            // A hit bird is pinned to frame 10. Others cycle frames 0 to 9 and wrap back to 0.
            if (huhn.dying)
            {
                huhn.actualImage = 10;
            }
            else if (huhn.actualImage < 9)
            {
                huhn.actualImage++;
            }
            else
            {
                huhn.actualImage = 0;
            }

            // The screen coordinates are swapped for movement: rightLeftSpeed moves birds along Y
            // and upDownSpeed drifts them along X, in the direction set by the up flag. A hit bird
            // instead moves 10 pixels toward smaller X each tick and is marked dead once it has
            // fallen past X 0.
            if (huhn.direction == 0)
            {
                // A direction-0 bird keeps moving until it is fully past the top edge (Y at or
                // below minus the sprite height) and X is not beyond Width. Then it is marked dead.
                if (huhn.rect.Y > -chickenRect.Height || huhn.rect.X > Width)
                {
                    if (huhn.dying)
                    {
                        huhn.rect.X -= 10;
                        huhn.dead = huhn.rect.Right < 0;
                    }
                    else
                    {
                        huhn.rect.Y -= rightLeftSpeed;
                        if (huhn.up)
                            huhn.rect.X += upDownSpeed;
                        else
                            huhn.rect.X -= upDownSpeed;
                    }
                }
                else
                {
                    huhn.dead = true;
                }
            }
            else
            {
                // Other birds head toward larger Y and are marked dead once Y reaches Height and X
                // is not beyond Width.
                if (huhn.rect.Y < Height || huhn.rect.X > Width)
                {
                    if (huhn.dying)
                    {
                        huhn.rect.X -= 10;
                        huhn.dead = huhn.rect.Right < 0;
                    }
                    else
                    {
                        huhn.rect.Y += rightLeftSpeed;
                        if (huhn.up)
                            huhn.rect.X += upDownSpeed;
                        else
                            huhn.rect.X -= upDownSpeed;
                    }
                }
                else
                {
                    huhn.dead = true;
                }
            }

            if (huhn.dead)
            {
                // Decrementing i after RemoveAt means the element that shifts into slot i is not
                // skipped on the next pass.
                moorHuehner.RemoveAt(i);
                i--;
            }
        }

        // tick starts at 0, so the first extra bird appears on the 11th tick. After the reset and
        // increment it is 1, so later birds appear every 10th tick.
        if (tick == 10)
        {
            moorHuehner.Add(new MoorHuhn());
            tick = 0;
        }
        tick++;
        Invalidate();
    }

    private void Main_MouseDown(object sender, MouseEventArgs e)
    {
        // A tap is treated as a 5×5 square at the touch point and tested for overlap with the
        // buttons, the ammo icon, the birds and the bonus target.
        mouseClick = new Rectangle(e.X, e.Y, 5, 5);

        // Retry restores the round values, the bird speed and the single starting bird, and sets
        // justStarted so the next paint replays the intro. It enables timer1 and timer2 again
        // because the game-over path turned them off, and ends the tap there, so it costs no
        // bullet.
        if (!running && retryGameOverImageRect.IntersectsWith(mouseClick))
        {
            score = "00000";
            time = "300";
            bullets = 5;
            running = true;
            time_seconds = 180;
            rightLeftSpeed = 10;
            moorHuehner.Clear();
            moorHuehner.Add(new MoorHuhn());
            tick = 0;
            justStarted = true;
            timer1.Enabled = true;
            timer2.Enabled = true;
            return;
        }

        if (!running && quitGameOverImageRect.IntersectsWith(mouseClick))
        {
            Application.Exit();
        }

        // Once the round is over, a tap only works the two buttons above.
        if (!running)
        {
            return;
        }

        // Reloading sets 6 instead of 5 because the same tap then falls through to the shot branch
        // and loses one. For example, 0 becomes 6, then 5, and the reload sound plays instead of
        // the shot sound.
        if (ammoImageRect.IntersectsWith(mouseClick))
        {
            bullets = 6;
        }

        // With no bullets left a tap only plays the empty sound, so it cannot hit anything.
        if (bullets == 0)
        {
            emptySound.Play();
        }
        else
        {
            if (ammoImageRect.IntersectsWith(mouseClick))
                reloadSound.Play();
            else
                shotSound.Play();

            bullets--;

            // Every bird under the tap that is not already falling is marked dying and scored: 15
            // points when klein is set, 10 otherwise. For example, "00040" plus 15 becomes "00055".
            foreach (MoorHuhn huhn in moorHuehner)
            {
                if (!huhn.dying && huhn.rect.IntersectsWith(mouseClick))
                {
                    huhn.dying = true;
                    if (huhn.klein)
                        score = string.Format("{0:D5}", Convert.ToInt32(score) + 15);
                    else
                        score = string.Format("{0:D5}", Convert.ToInt32(score) + 10);
                }
            }

            // The bonus target counts only while visible. Hiding it on a hit means the 30 points
            // can be collected once per appearance.
            if (showFront && frontImageRect.IntersectsWith(mouseClick))
            {
                showFront = false;
                score = string.Format("{0:D5}", Convert.ToInt32(score) + 30);
            }
        }
    }

    private void timer2_Tick(object sender, EventArgs e)
    {
        // The check runs before the decrement, so the round ends on the tick after the counter
        // reaches 0.
        if (time_seconds <= 0)
        {
            running = false;
            timer2.Enabled = false;
            if (Convert.ToInt32(score) > highScoreValue)
            {
                SaveHighScore();
                LoadHighScore();
            }
        }
        time_seconds--;
        // Splits the seconds into a minute digit and two second digits. For example, 179 gives
        // minutes 2 and 179 − 120 = 59, so time becomes "259".
        int minutes = time_seconds / 60;
        time = string.Format("{0:D1}", minutes) + string.Format("{0:D2}", time_seconds - 60 * minutes);
    }

    public void LoadHighScore()
    {
        // Reads the first line of the file next to the executable and parses it as an integer. A
        // missing file or non-numeric text throws.
        using (TextReader reader = new StreamReader(applicationDirectory + highScoreFile))
        {
            string line = reader.ReadLine();
            highScoreValue = int.Parse(line);
        }
    }

    public void SaveHighScore()
    {
        // Overwrites the file with the current score as plain decimal text, the format
        // LoadHighScore parses.
        using (TextWriter writer = new StreamWriter(applicationDirectory + highScoreFile))
        {
            writer.WriteLine(Convert.ToInt32(score));
        }
    }

    private void timer3_Tick(object sender, EventArgs e)
    {
        Random rnd = new Random();
        // The target is kept at least 30 pixels from the left and top edges. Its X is below Width
        // − 30 and its Y is below Height − 30.
        frontImageRect = new Rectangle(rnd.Next(30, Width - 30), rnd.Next(30, Height - 30), 30, 25);
        showFront = true;
        timer4.Enabled = true;
    }

    private void timer4_Tick(object sender, EventArgs e)
    {
        showFront = false;
        timer4.Enabled = false;
    }

    private void timer5_Tick(object sender, EventArgs e)
    {
        // Raises the bird speed along Y by one every 20 seconds. For example, the starting 10
        // becomes 13 after one minute.
        rightLeftSpeed++;
    }

    /// <summary>
    /// Losing focus ends the application. Closing the form takes its focus too, so a form that is
    /// already being disposed does not call Exit again.
    /// </summary>
    private void Main_LostFocus(object sender, EventArgs e)
    {
        if (!Disposing)
            Application.Exit();
    }
}
}

namespace MoorHuhn.Properties
{
/// <summary>
/// Gives lazy access to the resource table named MoorHuhn.Properties.Resources in this assembly.
/// </summary>
internal class Resources
{
    private static System.Resources.ResourceManager _resMgr;
    private static System.Globalization.CultureInfo _resCulture;

    internal Resources()
    {
    }

    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
    public static System.Resources.ResourceManager ResourceManager
    {
        get
        {
            // Creates the ResourceManager on first access and reuses it afterwards.
            if (_resMgr == null)
            {
                _resMgr = new System.Resources.ResourceManager("MoorHuhn.Properties.Resources", typeof(Resources).Assembly);
            }
            return _resMgr;
        }
    }

    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)]
    public static System.Globalization.CultureInfo Culture
    {
        // Returns whatever culture was last assigned. It is null until set.
        get { return _resCulture; }
        set { _resCulture = value; }
    }
}
}

namespace MoorHuhn
{
/// <summary>
/// Keeps a WAV file in memory and plays it through the PlaySound function exported by CoreDll.DLL.
/// </summary>
public class Sound
{
    private byte[] soundBytes;
    /// <summary>
    /// Keeps soundBytes in place for as long as the Sound lives, because an asynchronous PlaySound
    /// goes on reading the array after the call returns.
    /// </summary>
    private System.Runtime.InteropServices.GCHandle pinnedBytes;

    [System.Runtime.InteropServices.DllImport("CoreDll.DLL", EntryPoint = "PlaySound", SetLastError = true)]
    private static extern int WCE_PlaySoundBytes(byte[] szSound, IntPtr hMod, int flags);

    public Sound(Stream soundStream)
    {
        // The whole stream is read into one array sized from its Length, so the stream must
        // support Length.
        soundBytes = new byte[soundStream.Length];
        soundStream.Read(soundBytes, 0, soundBytes.Length);
        pinnedBytes = System.Runtime.InteropServices.GCHandle.Alloc(soundBytes, System.Runtime.InteropServices.GCHandleType.Pinned);
    }

    public void Play()
    {
        if (Enabled)
        {
            // SND_MEMORY makes PlaySound treat the array as WAV data in memory rather than a name,
            // and SND_ASYNC lets the call return while the sound plays.
            WCE_PlaySoundBytes(soundBytes, IntPtr.Zero, (int)(Flags.SND_ASYNC | Flags.SND_MEMORY));
        }
    }

    /// <summary>
    /// Shared switch: setting it to false silences every Sound instance.
    /// </summary>
    public static bool Enabled = true;

    /// <summary>
    /// Bit flags for PlaySound. Values are combined with bitwise OR.
    /// </summary>
    private enum Flags : int
    {
        SND_SYNC = 0x0000,
        SND_ASYNC = 0x0001,
        SND_NODEFAULT = 0x0002,
        SND_MEMORY = 0x0004,
        SND_LOOP = 0x0008,
        SND_NOSTOP = 0x0010,
        SND_NOWAIT = 0x00002000,
        SND_ALIAS = 0x00010000,
        SND_ALIAS_ID = 0x00110000,
        SND_FILENAME = 0x00020000,
        SND_RESOURCE = 0x00040004
    }
}

/// <summary>
/// Entry point: Application.Run shows the game form and runs its message loop until
/// Application.Exit is called.
/// </summary>
internal static class Program
{
    [MTAThread]
    private static void Main()
    {
        Application.Run(new Main());
    }
}
}
