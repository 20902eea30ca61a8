/*
 * Holds a point snapped onto a polyline together with DistanceA and its complement DistanceB,
 * which is the polyline's length minus DistanceA. All four values are fixed at construction, since
 * the setters are private. Example: on a polyline of length 10, DistanceA 3 gives DistanceB 7.
 * DistanceA is not range-checked, so a value above the length leaves DistanceB negative.
 */
namespace GalneVio
{
    public class SnappedPoint
    {
        private GalneVio.PointD point;
        private GalneVio.Polyline polyline;
        private double distanceA;
        private double distanceB;

        public SnappedPoint(GalneVio.Polyline polyline, GalneVio.PointD point, double distanceA)
        {
            this.Polyline = polyline;
            this.Point = point;
            this.DistanceA = distanceA;
            this.DistanceB = polyline.GetLength() - distanceA;
        }

        public GalneVio.PointD Point
        {
            get
            {
                return this.point;
            }
            private set
            {
                this.point = value;
            }
        }

        public GalneVio.Polyline Polyline
        {
            get
            {
                return this.polyline;
            }
            private set
            {
                this.polyline = value;
            }
        }

        public double DistanceA
        {
            get
            {
                return this.distanceA;
            }
            private set
            {
                this.distanceA = value;
            }
        }

        public double DistanceB
        {
            get
            {
                return this.distanceB;
            }
            private set
            {
                this.distanceB = value;
            }
        }
    }
}
