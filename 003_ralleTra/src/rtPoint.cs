/*
 * Serializable two-dimensional point whose coordinates array holds x at index 0 and y at index 1.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace ralleTra
{
    [Serializable()]
    public class rtPoint
    {
        private const int DIMENSIONS = 2;
        internal double[] coordinates;

        public rtPoint(double x, double y)
        {
            this.coordinates = new double[2];
            this.coordinates[0] = x;
            this.coordinates[1] = y;
        }
    }
}
