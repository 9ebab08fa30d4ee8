/*
 * Plain value types for drawing scan data in 3D: scan points grouped into lines, a camera position
 * with its look-at target and up vector, per-axis drawing scales, and four-cornered faces with a
 * color at each corner, grouped into named drawing objects. Nothing here computes or renders, and
 * every nested type is a struct, so assigning one copies its fields while any array inside stays
 * shared between the copies.
 */
using System;
using System.Drawing;

namespace VelveRia
{
    public class NORVATEC3Dvisualisation
    {
        public class NORVATEC3D
        {
            public NORVATEC3D() { }

            public struct Scanpoint
            {
                public int X;
                public int Z;
            }

            public struct Scanline
            {
                /// <summary>
                /// Null in a new Scanline, so it must be allocated before it is indexed.
                /// </summary>
                public Scanpoint[] ScanLine;
            }

            public struct Camera_Vector3
            {
                public int CameraX, CameraY, CameraZ;
                public int LookAtX, LookAtY, LookAtZ;
            }

            public struct BitmapDrawingScale
            {
                public double Xscale;
                public double Yscale;
                public int Zscale;
            }

            public struct CameraUP_Vector3
            {
                /// <summary>
                /// Unlike the int camera and target coordinates, the up vector is float, so it can
                /// hold fractional directions such as (0, 0.7071, 0.7071).
                /// </summary>
                public float UpX, UpY, UpZ;
            }

            public struct Quads
            {
                public int P1x, P1y, P1z; public Color P1c;
                public int P2x, P2y, P2z; public Color P2c;
                public int P3x, P3y, P3z; public Color P3c;
                public int P4x, P4y, P4z; public Color P4c;
                /// <summary>
                /// An instance method that never reads the value it is called on and returns a
                /// fresh Quads, so any value works as the receiver, for example
                /// default(Quads).newQuad(...), and that receiver is left unchanged.
                /// </summary>
                public Quads newQuad(int Point1X, int Point1Y, int Point1Z, Color Point1Color, 
                                     int Point2X, int Point2Y, int Point2Z, Color Point2Color,
                                     int Point3X, int Point3Y, int Point3Z, Color Point3Color,
                                     int Point4X, int Point4Y, int Point4Z, Color Point4Color)
                {
                    Quads ReturnVal = new Quads();
                    ReturnVal.P1x = Point1X; ReturnVal.P1y = Point1Y; ReturnVal.P1z = Point1Z; ReturnVal.P1c = Point1Color;
                    ReturnVal.P2x = Point2X; ReturnVal.P2y = Point2Y; ReturnVal.P2z = Point2Z; ReturnVal.P2c = Point2Color;
                    ReturnVal.P3x = Point3X; ReturnVal.P3y = Point3Y; ReturnVal.P3z = Point3Z; ReturnVal.P3c = Point3Color;
                    ReturnVal.P4x = Point4X; ReturnVal.P4y = Point4Y; ReturnVal.P4z = Point4Z; ReturnVal.P4c = Point4Color;
                    return ReturnVal;
                }
            }

            public struct DrawingObject
            {
                public Quads[] Object_To_Draw;
                public String ObjectName;
                public bool ForceSolid;
            }
        }
    }
}
