/*
 * A non-generic IComparer for sorts such as ArrayList.Sort that compares boxed Points on one
 * coordinate only, chosen when it is built. Points with equal coordinates compare as equal,
 * whatever their other coordinate.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace VelveRia {

    /// <summary>
    /// Description of NORVATEC_PointSort.
    /// </summary>
    public class NORVATEC_PointSort : IComparer {
        // Compare modes
	    private Mode currentMode;
	
        public NORVATEC_PointSort(Mode mode) {
            currentMode = mode;
        }		

    	int IComparer.Compare(Object a, Object b) {
    		
            // Both arguments must be boxed Points, or the unboxing throws InvalidCastException.
            Point aa = (Point) a;
            Point bb = (Point) b;
			
    	    if (currentMode == Mode.X) {
    	    	if (aa.X > bb.X) return 1;
    	        if (aa.X < bb.X) return -1;
    	        return 0;
    	    } else {
    	    	if (aa.Y > bb.Y) return 1;
    	        if (aa.Y < bb.Y) return -1;
    	        return 0;
    	    }
        }
        
        public enum Mode {X, Y};
	}
}
