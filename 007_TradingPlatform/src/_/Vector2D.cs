// ReSharper disable All

namespace 난
{
    internal struct Vector2D // Vector
    {
        public double X { get; private set; }
        public double Y { get; private set; }

        public Vector2D(double x, double y)
        {
            X = x;
            Y = y;
        }

        /// <summary>
        /// The z part of the 3D cross product. (1,0) with (0,1) gives 1, swapped gives -1, and zero
        /// means the vectors are parallel.
        /// </summary>
        public static double Cross(Vector2D first, Vector2D second)
        {
            return first.X* second.Y - first.Y * second.X;
        }
    }
}
