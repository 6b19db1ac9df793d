// Stand-in for Rhino's views and viewports: the CAD host can't be had here. A view is a plain
// record of a camera (location, target, up), a projection (parallel or perspective, a fixed
// field of view), a client size and a construction plane; the camera and screen maths are real.
using System;
using System.Drawing;
using Rhino.Geometry;

namespace Rhino.Display
{
    public class RhinoView
    {
        internal RhinoView(string name, Point3d camera, Vector3d up, bool parallel, Plane cplane)
        {
            ActiveViewport = new RhinoViewport(name, camera, up, parallel, cplane);
        }

        public RhinoViewport ActiveViewport { get; }
        public Guid ActiveViewportID => ActiveViewport.Id;
        // Where the view's client area sits on the screen.
        public Rectangle ScreenRectangle { get; set; } = new Rectangle(0, 0, 800, 600);

        public System.Drawing.Point ScreenToClient(System.Drawing.Point screenPoint) =>
            new System.Drawing.Point(screenPoint.X - ScreenRectangle.X, screenPoint.Y - ScreenRectangle.Y);
    }

    public class RhinoViewport
    {
        // Half the horizontal field of view (a 50 mm lens on a 36 mm frame).
        static readonly double HalfAngle = Math.Atan(18.0 / 50.0);
        readonly Plane _cplane;

        internal RhinoViewport(string name, Point3d camera, Vector3d up, bool parallel, Plane cplane)
        {
            Name = name;
            IsParallelProjection = parallel;
            CameraUp = up;
            _cplane = cplane;
            SetCameraLocations(Point3d.Origin, camera);
        }

        public Guid Id { get; } = Guid.NewGuid();
        public string Name { get; }
        public bool IsParallelProjection { get; }
        public Size Size { get; } = new Size(800, 600);
        public Point3d CameraLocation { get; private set; }
        public Point3d CameraTarget { get; private set; }
        public Vector3d CameraUp { get; private set; }
        public Vector3d CameraDirection => CameraTarget - CameraLocation;

        public Plane ConstructionPlane() => _cplane;

        // Moves the camera; the up direction keeps as close to the old one as the new direction allows.
        public void SetCameraLocations(Point3d targetLocation, Point3d cameraLocation)
        {
            Vector3d dir = targetLocation - cameraLocation;
            if (!Unit(ref dir)) return;
            CameraTarget = targetLocation;
            CameraLocation = cameraLocation;
            foreach (var guess in new[] { CameraUp, new Vector3d(0, 0, 1), new Vector3d(0, 1, 0) })
            {
                Vector3d up = guess - dir * Dot(guess, dir);
                if (Unit(ref up)) { CameraUp = up; break; }
            }
        }

        // A plane at the camera: X to the right of the screen, Y up, Z back toward the viewer.
        public bool GetCameraFrame(out Plane frame)
        {
            Vector3d dir = CameraDirection;
            Unit(ref dir);
            frame = new Plane(CameraLocation, Cross(dir, CameraUp), CameraUp);
            return true;
        }

        // The line of world points under a client pixel, from the camera plane to twice the
        // target distance.
        public Line ClientToWorld(System.Drawing.Point clientPoint)
        {
            Vector3d dir = CameraDirection;
            double dist = dir.Length;
            Unit(ref dir);
            Vector3d right = Cross(dir, CameraUp);
            double pixel = 2 * dist * Math.Tan(HalfAngle) / Math.Max(1, Size.Width);
            Vector3d offset = right * ((clientPoint.X - Size.Width / 2.0) * pixel) + CameraUp * ((Size.Height / 2.0 - clientPoint.Y) * pixel);
            if (IsParallelProjection)
            {
                Point3d start = CameraLocation + offset;
                return new Line(start, start + dir * (2 * dist));
            }
            return new Line(CameraLocation, CameraLocation + (dir * dist + offset) * 2);
        }

        static double Dot(Vector3d a, Vector3d b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
        static Vector3d Cross(Vector3d a, Vector3d b) =>
            new Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        static bool Unit(ref Vector3d v)
        {
            double l = Math.Sqrt(Dot(v, v));
            if (l < 1e-12) return false;
            v = new Vector3d(v.X / l, v.Y / l, v.Z / l);
            return true;
        }
    }
}
