/*
 * Drives the game's Main form through reflection: tests read and write its private fields, call
 * its protected event handlers directly, and compare painted pixels and captured sound output with
 * the embedded resources. Most tests start from Playing, which skips the intro and empties the
 * bird list so that bird positions are fully set by the test. Sound is checked by pointing the
 * process's standard error at a temp file around an action, then comparing that text with lines
 * built from the named WAV resource's size. The high-score test rewrites a file beside the
 * assembly and puts its earlier text back afterwards.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Xunit;

namespace MoorHuhn.Tests
{
    public class MainTests
    {
        /// <summary>
        /// Matches only non-public instance members, so the helpers below reach private fields and
        /// protected On* handlers but never statics.
        /// </summary>
        const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance;

        /// <summary>
        /// A misspelled name makes GetField return null, so the test fails with a
        /// NullReferenceException instead of a clear assertion.
        /// </summary>
        static T Get<T>(object owner, string name) { return (T)owner.GetType().GetField(name, Private).GetValue(owner); }
        static void Set(object owner, string name, object value) { owner.GetType().GetField(name, Private).SetValue(owner, value); }

        // Raises a form or timer event the way the control does, so the constructor's wiring is tested too.
        static void Raise(object control, string method, EventArgs e)
        {
            // Picks the overload whose one parameter matches e's runtime type exactly, so
            // MouseEventArgs finds OnMouseDown and EventArgs.Empty finds OnTick.
            control.GetType().GetMethod(method, Private, null, new[] { e.GetType() }, null).Invoke(control, new object[] { e });
        }
        /// <summary>
        /// Fetches the named Timer field and fires its Tick handlers at once, with no real interval
        /// or message loop.
        /// </summary>
        static void Tick(Main main, string timer) { Raise(Get<Timer>(main, timer), "OnTick", EventArgs.Empty); }
        /// <summary>
        /// One left-button press with no wheel delta at client point p; no mouse-up follows.
        /// </summary>
        static void Tap(Main main, Point p) { Raise(main, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)); }
        /// <summary>
        /// Uses integer halves, so Rectangle(100, 100, 49, 77) gives (124, 138).
        /// </summary>
        static Point Centre(Rectangle r) { return new Point(r.X + r.Width / 2, r.Y + r.Height / 2); }

        static Bitmap Paint(Main main)
        {
            // The throwaway target only supplies a Graphics for the paint handler; what the
            // handler drew is read from the form's backBuffer field after the target is disposed.
            using (var target = new Bitmap(main.ClientSize.Width, main.ClientSize.Height))
            using (var g = Graphics.FromImage(target))
                Raise(main, "OnPaint", new PaintEventArgs(g, main.ClientRectangle));
            return Get<Bitmap>(main, "backBuffer");
        }
        // Reads the top middle of a drawing, since some of the game-over screen runs past a 96 DPI window.
        static Color At(Bitmap b, Rectangle r) { return b.GetPixel(r.X + r.Width / 2, r.Y + 2); }
        static Color Art(string name)
        {
            // Samples the top-left pixel of the embedded GIF named MoorHuhn.<name>.gif, so a match
            // with At means that colour was drawn at the sampled point.
            return new Bitmap(typeof(Main).Assembly.GetManifestResourceStream("MoorHuhn." + name + ".gif")).GetPixel(0, 0);
        }

        // The CoreDll stand-in reports each sound it is handed on standard error; this reads those lines.
        [DllImport("libc")] static extern int dup(int fd);
        [DllImport("libc")] static extern int dup2(int fd, int fd2);
        [DllImport("libc")] static extern int close(int fd);
        /// <summary>
        /// These resolve only where a libc library can be loaded, which ties the sound checks to a
        /// Unix-like runtime.
        /// </summary>
        [DllImport("libc")] static extern int open(string path, int flags, int mode);

        static string Played(Action action)
        {
            string path = Path.GetTempFileName();
            // Keeps a duplicate of fd 2 so it can be restored; GetTempFileName has already created
            // the empty file, so open needs no create flag.
            int saved = dup(2), file = open(path, 1, 0);
            // From here, writes to standard error land in the temp file; the file's own descriptor
            // is then closed because fd 2 now holds it.
            dup2(file, 2);
            close(file);
            try { action(); }
            finally { dup2(saved, 2); close(saved); }
            // An empty result means nothing was reported, which tests use to prove no sound
            // played.
            return File.ReadAllText(path);
        }
        static string Reported(string name, int times = 1)
        {
            // The expected line depends only on the resource's byte length, so any WAV of n bytes
            // gives the same text.
            long size = typeof(Main).Assembly.GetManifestResourceStream("MoorHuhn." + name + ".wav").Length;
            string line = "PlaySound: WAVE of " + size + " bytes\n";
            string all = "";
            // With times 6 the result is six identical lines; times 0 would give "".
            for (int i = 0; i < times; i++) all += line;
            return all;
        }

        // A started game past its intro, with no birds in the way unless a test adds them.
        static Main Playing()
        {
            var main = new Main();
            // With justStarted cleared, the next paint skips the intro, which the first test shows
            // plays six beeps.
            Set(main, "justStarted", false);
            // Removes the one bird the constructor adds, as the first test confirms.
            Get<List<MoorHuhn>>(main, "moorHuehner").Clear();
            return main;
        }
        static MoorHuhn Bird(Main main, Rectangle rect, bool klein = false, int direction = 1)
        {
            // Birds are appended, so list order follows call order; up is false so movement tests
            // start from a known vertical state.
            var huhn = new MoorHuhn { rect = rect, klein = klein, direction = direction, up = false };
            Get<List<MoorHuhn>>(main, "moorHuehner").Add(huhn);
            return huhn;
        }

        [Fact]
        public void StartPlaysTheIntroThenShowsThePlayScreen()
        {
            using (var main = new Main())
            {
                // Show must come first so the form is visible before the intro paint.
                main.Show();
                Assert.True(main.Visible);
                Bitmap screen = null;
                Assert.Equal(Reported("beep", 6), Played(() => screen = Paint(main)));
                Assert.False(Get<bool>(main, "justStarted"));
                Assert.Equal(Art("score"), At(screen, Get<Rectangle>(main, "scoreTextRect")));
                Assert.Equal(Art("time"), At(screen, Get<Rectangle>(main, "timeTextRect")));
                Assert.Equal(Art("big5"), At(screen, Get<Rectangle>(main, "bulletCountRect")));
                Assert.Single(Get<List<MoorHuhn>>(main, "moorHuehner"));
            }
        }

        [Fact]
        public void BirdsFlapMoveLeaveAndArriveEveryTenTicks()
        {
            var main = Playing();
            var birds = Get<List<MoorHuhn>>(main, "moorHuehner");
            // Frame 9 is set so the next tick shows the flap frame wrapping to 0.
            MoorHuhn flying = Bird(main, new Rectangle(100, 0, 49, 77));
            flying.actualImage = 9;
            // One bird sits just above the top edge and one at the form's Height; the list drops
            // from 3 to 2 after the next tick.
            Bird(main, new Rectangle(100, -77, 49, 77), direction: 0);
            Bird(main, new Rectangle(100, main.Height, 49, 77));
            // Presets the counter so the tick that follows lands on the ten-tick boundary.
            Set(main, "tick", 10);

            Tick(main, "timer1");
            Assert.Equal(0, flying.actualImage);
            // One tick moves the in-view bird 3 left and 10 down.
            Assert.Equal(new Point(97, 10), flying.rect.Location);
            Assert.Equal(2, birds.Count);
            Assert.Same(flying, birds[0]);

            // Nine more ticks take the frame from 0 back to 9 with no arrival; the tenth adds a
            // bird.
            for (int i = 0; i < 9; i++) Tick(main, "timer1");
            Assert.Equal(9, flying.actualImage);
            Assert.Equal(2, birds.Count);
            Tick(main, "timer1");
            Assert.Equal(3, birds.Count);
        }

        [Fact]
        public void TapCostsABulletAndEveryBirdUnderItFalls()
        {
            var main = Playing();
            MoorHuhn big = Bird(main, new Rectangle(100, 100, 49, 77));
            MoorHuhn small = Bird(main, new Rectangle(120, 120, 22, 35), klein: true);
            MoorHuhn missed = Bird(main, new Rectangle(10, 300, 49, 77));

            // (125, 125) lies inside both the big bird (x 100..149) and the small one (x
            // 120..142), so a single shot hits both and pays 25 together.
            Assert.Equal(Reported("schuss2"), Played(() => Tap(main, new Point(125, 125))));
            Assert.Equal(4, Get<int>(main, "bullets"));
            Assert.Equal("00025", Get<string>(main, "score"));
            Assert.False(missed.dying);
            // A second shot at the same birds adds nothing, since both are already falling.
            Played(() => Tap(main, new Point(125, 125)));
            Assert.Equal("00025", Get<string>(main, "score"));

            Tick(main, "timer1");
            Assert.Equal(10, small.actualImage);
            // After the hit, the big bird moves to x 90 on one tick rather than the 97 seen for a
            // flying bird.
            Assert.Equal(new Point(90, 100), big.rect.Location);
            // Fifteen ticks in total are enough for both hit birds to leave the list.
            for (int i = 0; i < 14; i++) Tick(main, "timer1");
            var birds = Get<List<MoorHuhn>>(main, "moorHuehner");
            Assert.DoesNotContain(big, birds);
            Assert.DoesNotContain(small, birds);
        }

        [Fact]
        public void TapWithoutBulletsHitsNothing()
        {
            var main = Playing();
            MoorHuhn huhn = Bird(main, new Rectangle(100, 100, 49, 77));
            Set(main, "bullets", 0);
            Assert.Equal(Reported("empty"), Played(() => Tap(main, new Point(110, 110))));
            Assert.False(huhn.dying);
            Assert.Equal("00000", Get<string>(main, "score"));
            // Bullets stay at 0 and never go negative.
            Assert.Equal(0, Get<int>(main, "bullets"));
        }

        [Fact]
        public void TapOnTheAmmoReloads()
        {
            var main = Playing();
            Set(main, "bullets", 0);
            // Tapping the centre of the ammo picture refills from 0 to 5 and plays the reload
            // sound.
            Assert.Equal(Reported("reload"), Played(() => Tap(main, Centre(Get<Rectangle>(main, "ammoImageRect")))));
            Assert.Equal(5, Get<int>(main, "bullets"));
        }

        [Fact]
        public void BonusTargetShowsForASecondAndPaysOncePerShowing()
        {
            var main = Playing();
            Tick(main, "timer3");
            Assert.True(Get<bool>(main, "showFront"));
            Assert.True(Get<Timer>(main, "timer4").Enabled);
            Point target = Centre(Get<Rectangle>(main, "frontImageRect"));
            // Two taps on the bonus target pay 30 once; Played only swallows the sound output.
            Played(() => { Tap(main, target); Tap(main, target); });
            Assert.Equal("00030", Get<string>(main, "score"));

            Tick(main, "timer3");
            // timer4 hides the target and stops itself, so the same spot then pays nothing.
            Tick(main, "timer4");
            Assert.False(Get<bool>(main, "showFront"));
            Assert.False(Get<Timer>(main, "timer4").Enabled);
            Played(() => Tap(main, Centre(Get<Rectangle>(main, "frontImageRect"))));
            Assert.Equal("00030", Get<string>(main, "score"));
        }

        [Fact]
        public void ClockCountsDownAndEndsTheRound()
        {
            var main = Playing();
            Tick(main, "timer2");
            // The clock starts from the "300" that a retry restores and reads "259" after one
            // second.
            Assert.Equal("259", Get<string>(main, "time"));
            Assert.True(Get<bool>(main, "running"));

            Set(main, "time_seconds", 1);
            // From 1 second the clock shows "000" but the round ends only on the next tick.
            Tick(main, "timer2");
            Assert.Equal("000", Get<string>(main, "time"));
            Tick(main, "timer2");
            Assert.False(Get<bool>(main, "running"));
            Assert.False(Get<Timer>(main, "timer2").Enabled);

            Bitmap screen = Paint(main);
            Assert.Equal(Art("go_retry"), At(screen, Get<Rectangle>(main, "retryGameOverImageRect")));
            // A score of 00000 shows a big zero as its first game-over digit.
            Assert.Equal(Art("big0"), At(screen, Get<Rectangle[]>(main, "gameOverScoreRect")[0]));
            Assert.False(Get<Timer>(main, "timer1").Enabled);

            MoorHuhn huhn = Bird(main, new Rectangle(100, 100, 49, 77));
            // After the round ends, a tap makes no sound and hits nothing.
            Assert.Equal("", Played(() => Tap(main, new Point(110, 110))));
            Assert.False(huhn.dying);
            Assert.Equal("00000", Get<string>(main, "score"));
        }

        [Fact]
        public void BirdsSpeedUpEveryTwentySeconds()
        {
            var main = Playing();
            MoorHuhn huhn = Bird(main, new Rectangle(100, 0, 49, 77));
            Tick(main, "timer5");
            Tick(main, "timer1");
            // Without the speed-up the bird would move 10 down on a tick, as in the flapping test;
            // one timer5 tick makes it 11.
            Assert.Equal(11, huhn.rect.Y);
        }

        [Theory]
        [InlineData(40, "00050", true)]
        [InlineData(60, "00050", false)]
        public void HighScoreIsKeptBesideTheGame(int stored, string score, bool beaten)
        {
            string file = Path.Combine(Path.GetDirectoryName(typeof(Main).Assembly.Location), "highscore.bin");
            // The file must already exist here; its text is written back in finally.
            string before = File.ReadAllText(file);
            try
            {
                File.WriteAllText(file, stored + "\n");
                var main = Playing();
                Assert.Equal(stored, Get<int>(main, "highScoreValue"));
                Set(main, "score", score);
                Set(main, "time_seconds", 0);
                // With 0 seconds left, a single tick ends the round and saves the score.
                Tick(main, "timer2");

                // Stripping \r lets Windows line endings compare equal.
                Assert.Equal((beaten ? 50 : stored) + "\n", File.ReadAllText(file).Replace("\r", ""));
                Assert.Equal(beaten ? 50 : stored, Get<int>(main, "highScoreValue"));
                Color shown = At(Paint(main), Get<Rectangle>(main, "HiScoreImageRect"));
                // The high-score picture is drawn only when 50 beats the stored value.
                Assert.Equal(beaten, shown == Art("highscore"));
            }
            finally { File.WriteAllText(file, before); }
        }

        [Fact]
        public void RetryStartsANewRound()
        {
            var main = Playing();
            Set(main, "score", "00120");
            Set(main, "bullets", 2);
            MoorHuhn old = Bird(main, new Rectangle(100, 0, 49, 77));
            // Raises the speed before ending the round, so the retry must reset it to 10.
            Tick(main, "timer5");
            Set(main, "time_seconds", 0);
            Tick(main, "timer2");
            // Paints the game-over screen before the retry tap, as a player would see it.
            Paint(main);

            Tap(main, Centre(Get<Rectangle>(main, "retryGameOverImageRect")));
            Assert.Equal(10, main.rightLeftSpeed);
            Assert.NotSame(old, Assert.Single(Get<List<MoorHuhn>>(main, "moorHuehner")));
            Assert.Equal("00000", Get<string>(main, "score"));
            Assert.Equal("300", Get<string>(main, "time"));
            Assert.Equal(5, Get<int>(main, "bullets"));
            Assert.True(Get<bool>(main, "running"));
            Assert.True(Get<Timer>(main, "timer1").Enabled);
            Assert.True(Get<Timer>(main, "timer2").Enabled);
            // A retry brings back the intro, so the next paint plays six beeps again.
            Assert.Equal(Reported("beep", 6), Played(() => Paint(main)));
        }

        [Fact]
        public void QuitAndLeavingTheWindowEndTheProgram()
        {
            var main = Playing();
            main.Show();
            // With running false, taps go to the game-over buttons, so the quit tap closes the
            // form.
            Set(main, "running", false);
            Played(() => Tap(main, Centre(Get<Rectangle>(main, "quitGameOverImageRect"))));
            Assert.Empty(Application.OpenForms);

            main = Playing();
            main.Show();
            // Losing focus also closes the form.
            Raise(main, "OnLostFocus", EventArgs.Empty);
            Assert.Empty(Application.OpenForms);
        }

        [Fact]
        public void SoundPlaysFromMemoryUnlessDisabled()
        {
            var shot = new Sound(typeof(Main).Assembly.GetManifestResourceStream("MoorHuhn.schuss2.wav"));
            Assert.Equal(Reported("schuss2"), Played(shot.Play));
            // Enabled is static and shared by every Sound, so finally turns it back on for the
            // tests that follow.
            Sound.Enabled = false;
            try { Assert.Equal("", Played(shot.Play)); }
            finally { Sound.Enabled = true; }
        }
    }
}
