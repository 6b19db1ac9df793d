// Stand-in for the Rhino document's objects, attributes, layers, materials and tables: the CAD host
// can't be had here. Plain in-memory tables: objects keep a copy of their geometry and attributes,
// layers keep name, colour and a deleted flag (indices stay stable), clipping planes keep their
// plane, size and viewports.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
    public enum ObjectColorSource { ColorFromLayer, ColorFromObject }

    public class ObjectAttributes
    {
        public int LayerIndex { get; set; }
        public string Name { get; set; }
        public ObjectColorSource ColorSource { get; set; } = ObjectColorSource.ColorFromLayer;
        public Color ObjectColor { get; set; } = Color.Black;
        internal ObjectAttributes Copy() => (ObjectAttributes)MemberwiseClone();
    }

    public class RhinoObject
    {
        internal RhinoObject(GeometryBase geometry, ObjectAttributes attributes)
        {
            Geometry = geometry;
            Attributes = attributes?.Copy() ?? new ObjectAttributes();
        }

        public Guid Id { get; } = Guid.NewGuid();
        public GeometryBase Geometry { get; }
        public ObjectAttributes Attributes { get; }
        public bool IsSelected { get; set; }
    }

    public class ClippingPlaneObject : RhinoObject
    {
        /// <summary>
        /// This stub passes null geometry, so Geometry is null for a clipping plane, whereas in
        /// Rhino a ClippingPlaneObject's geometry is a ClippingPlaneSurface. ScaleAll therefore
        /// scales the plane origin, width and height directly instead of through Geometry.
        /// </summary>
        internal ClippingPlaneObject(Plane plane, double width, double height, Guid viewportId) : base(null, null)
        {
            Plane = plane;
            Width = width;
            Height = height;
            ViewportIds = new List<Guid> { viewportId };
        }

        public Plane Plane { get; internal set; }
        public double Width { get; internal set; }
        public double Height { get; internal set; }
        public List<Guid> ViewportIds { get; }
    }

    public class Layer
    {
        /// <summary>
        /// Name and Color can only be set inside this assembly in this stub, whereas Rhino's Layer
        /// has public setters for both.
        /// </summary>
        public string Name { get; internal set; }
        public Color Color { get; internal set; }
        public int Index { get; internal set; }
        public bool IsDeleted { get; internal set; }
    }

    public class Material
    {
        public Color DiffuseColor { get; set; } = Color.White;
        public Color AmbientColor { get; set; } = Color.Black;
        public Color EmissionColor { get; set; } = Color.Black;
        public Color ReflectionColor { get; set; } = Color.White;
        public double Reflectivity { get; set; }
        public double ReflectionGlossiness { get; set; }
        public string BitmapTexture { get; private set; }

        public bool SetBitmapTexture(string filename)
        {
            if (string.IsNullOrEmpty(filename)) return false;
            BitmapTexture = filename;
            return true;
        }

        internal Material Copy() => (Material)MemberwiseClone();

        public override string ToString()
        {
            string C(Color c) => c.R + "," + c.G + "," + c.B;
            return "Material diffuse=" + C(DiffuseColor) + " ambient=" + C(AmbientColor) + " emission=" + C(EmissionColor)
                + " reflection=" + C(ReflectionColor) + " reflectivity=" + Reflectivity + " glossiness=" + ReflectionGlossiness
                + (BitmapTexture != null ? " texture=" + BitmapTexture : "");
        }
    }
}

namespace Rhino.DocObjects.Tables
{
    public class ObjectTable : IEnumerable<RhinoObject>
    {
        readonly RhinoDoc _doc;
        readonly List<RhinoObject> _objects = new List<RhinoObject>();
        internal ObjectTable(RhinoDoc doc) { _doc = doc; }

        Guid Add(RhinoObject o) { _objects.Add(o); return o.Id; }
        public Guid AddPoint(Point3d point, ObjectAttributes attributes) => Add(new RhinoObject(new Rhino.Geometry.Point(point), attributes));
        public Guid AddCurve(Curve curve, ObjectAttributes attributes) => curve == null ? Guid.Empty : Add(new RhinoObject(curve.Duplicate(), attributes));
        public Guid AddBrep(Brep brep, ObjectAttributes attributes) => brep == null ? Guid.Empty : Add(new RhinoObject(brep.Duplicate(), attributes));
        public Guid AddMesh(Mesh mesh, ObjectAttributes attributes) => mesh == null ? Guid.Empty : Add(new RhinoObject(mesh.Duplicate(), attributes));

        public Guid AddClippingPlane(Plane plane, double uMagnitude, double vMagnitude, Guid clippedViewportId)
        {
            if (!plane.IsValid || uMagnitude <= 0 || vMagnitude <= 0) return Guid.Empty;
            return Add(new ClippingPlaneObject(plane, uMagnitude, vMagnitude, clippedViewportId));
        }

        public bool Delete(Guid objectId, bool quiet) => _objects.RemoveAll(o => o.Id == objectId) > 0;

        internal void ScaleAll(double factor)
        {
            var xf = Transform.Scale(Point3d.Origin, factor);
            foreach (var o in _objects)
            {
                o.Geometry?.Transform(xf);
                if (o is ClippingPlaneObject cp)
                {
                    var p = cp.Plane;
                    p.Origin = new Point3d(p.Origin.X * factor, p.Origin.Y * factor, p.Origin.Z * factor);
                    cp.Plane = p;
                    cp.Width *= factor;
                    cp.Height *= factor;
                }
            }
        }

        // Enumerates a snapshot, so objects may be deleted while the table is walked.
        public IEnumerator<RhinoObject> GetEnumerator() => _objects.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class LayerTable : IEnumerable<Layer>
    {
        readonly RhinoDoc _doc;
        readonly List<Layer> _layers = new List<Layer>();
        internal LayerTable(RhinoDoc doc)
        {
            _doc = doc;
            Add("Default", Color.Black);
        }

        public int Count => _layers.Count;
        public Layer this[int index] => _layers[index];
        public int CurrentLayerIndex { get; private set; }

        // Layer names are compared ignoring case, as the host does.
        public int Find(string layerName, bool ignoreDeletedLayers)
        {
            var l = _layers.FirstOrDefault(x => string.Equals(x.Name, layerName, StringComparison.OrdinalIgnoreCase)
                && !(ignoreDeletedLayers && x.IsDeleted));
            return l?.Index ?? -1;
        }

        public int Add(string layerName, Color layerColor)
        {
            if (string.IsNullOrWhiteSpace(layerName) || Find(layerName, true) >= 0) return -1;
            _layers.Add(new Layer { Name = layerName, Color = layerColor, Index = _layers.Count });
            return _layers.Count - 1;
        }

        // The current layer and a layer that still holds objects can't be deleted.
        public bool Delete(int layerIndex, bool quiet)
        {
            if (layerIndex < 0 || layerIndex >= _layers.Count || _layers[layerIndex].IsDeleted || layerIndex == CurrentLayerIndex)
                return false;
            if (_doc.Objects.Any(o => o.Attributes.LayerIndex == layerIndex)) return false;
            _layers[layerIndex].IsDeleted = true;
            return true;
        }

        public IEnumerator<Layer> GetEnumerator() => _layers.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ViewTable : IEnumerable<RhinoView>
    {
        readonly List<RhinoView> _views = new List<RhinoView>();

        // The four standard views, each looking at the origin from 100 units; Perspective is active.
        internal ViewTable()
        {
            _views.Add(new RhinoView("Top", new Point3d(0, 0, 100), new Vector3d(0, 1, 0), true, Plane.WorldXY));
            _views.Add(new RhinoView("Front", new Point3d(0, -100, 0), new Vector3d(0, 0, 1), true,
                new Plane(Point3d.Origin, new Vector3d(1, 0, 0), new Vector3d(0, 0, 1))));
            _views.Add(new RhinoView("Right", new Point3d(100, 0, 0), new Vector3d(0, 0, 1), true,
                new Plane(Point3d.Origin, new Vector3d(0, 1, 0), new Vector3d(0, 0, 1))));
            _views.Add(new RhinoView("Perspective", new Point3d(60, -80, 50), new Vector3d(0, 0, 1), false, Plane.WorldXY));
            ActiveView = _views[3];
        }

        public RhinoView ActiveView { get; set; }
        public IEnumerator<RhinoView> GetEnumerator() => _views.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
