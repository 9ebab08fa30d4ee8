/*
 * Orders Points by X ascending, and by Y ascending when X is equal, for generic sorts: (1,5) comes
 * before (1,7), which comes before (2,0).
 */
using System.Collections.Generic;
using System.Drawing;

namespace VelveRia
{
    /// <summary>
    /// Description of NORVATEC_PointComparer.
    /// </summary>
    public class NORVATEC_PointComparer : IComparer<Point>
    {
        public int Compare(Point first, Point second)
        {
            // Up first
            if (first.X == second.X)
            {
                return first.Y - second.Y;
            }
            else
            {
                return first.X - second.X;
            }
        }
    }
}
