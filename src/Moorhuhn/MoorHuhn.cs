/*
 * Holds one bird's state in public fields, all drawn in the constructor from a single Random in a
 * fixed order (direction, klein, up, then x), and it reads Main.width and Main.height, so both
 * must be set before any bird is created.
 */
using System;
using System.Drawing;

namespace MoorHuhn
{
    class MoorHuhn
    {
        public Rectangle rect;
        public Boolean dead;
        public Boolean dying;
        public int actualImage;
        public int direction;
        public Boolean up;
        public Boolean klein;

        public MoorHuhn()
        {
            Random rnd = new Random();
            // A value of 0 places the rectangle's top at Main.height, and 1 places it at y = 0.
            direction = rnd.Next(0, 2);
            if (rnd.Next(0, 2) == 1)
                klein = true;
            else
                klein = false;
            if (rnd.Next(0, 2) == 1)
                up = true;
            else
                up = false;
            actualImage = 0;
            if (direction == 0)
            {
                // X falls in [50, Main.width - 50), and Next throws if Main.width is below 100.
                if (klein == true)
                    rect = new Rectangle(rnd.Next(50, Main.width - 50), Main.height, 22, 35);
                else
                    rect = new Rectangle(rnd.Next(50, Main.width - 50), Main.height, 49, 77);
            }
            else
            {
                if (klein == true)
                    rect = new Rectangle(rnd.Next(50, Main.width - 50), 0, 22, 35);
                else
                    rect = new Rectangle(rnd.Next(50, Main.width - 50), 0, 49, 77);
            }
        }
    }
}
