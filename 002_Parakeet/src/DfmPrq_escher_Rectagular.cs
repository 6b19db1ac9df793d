/*
 * Builds a Grasshopper component that lays a grid of square cells on a base plane and replaces
 * each cell's four edges with custom curves, so the result is a network of closed outlines that
 * fit against their neighbours. SolveInstance reads the inputs and builds the cells. It then sums
 * each edge midpoint's distances to the meta points and normalises those sums into per-edge tween
 * parameters. The first curve list feeds the bottom and top edges and the second feeds the right
 * and left edges: each list is scaled to the cell size, TweenCurve blends it at the edge's
 * parameter, and a plane-to-plane transform fits the result onto the edge. TweenCurve reorients
 * and reparameterises the curve objects in the list it is given, so later calls see those changes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Parakeet.Properties;

using Grasshopper.Kernel;

using Rhino.Geometry;
using Rhino.Geometry.Intersect;

using Rhino.Collections;


namespace Parakeet
{
    /// <summary>
    /// Grasshopper component with no fields; all state lives in locals of SolveInstance and in the
    /// arguments passed to the helper methods.
    /// </summary>
    public class DfmPrq_escher_Rectagular : GH_Component
    {
        /// <summary>
        /// Passes the display name, nickname, description, tab and subcategory to GH_Component,
        /// which lists the component under the Parakeet tab.
        /// </summary>
        public DfmPrq_escher_Rectagular()
          : base("Meta Escher Quadriladeral", "MetaEscherQuad",
              "Generates a Heterogeneous Tiling (Deformation Parquet) of Custom Curves Based on a Quadriladeral (Square) Grid [Best Known from Drawings of M.C.Escher (1898-1972)]",
              "Parakeet", "M.C.Escher Tilings")
        {
        }

        /// <summary>
        /// Registers seven inputs whose indices 0 to 6 are the ones SolveInstance reads back, so
        /// reordering them here means changing those indices too.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Defaults to the world XY plane: origin with unit X and Y axes.
            pManager.AddPlaneParameter("Plane", "P", "Base Plane for Grid", GH_ParamAccess.item, new Plane(new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0)));
            // This list supplies the bottom and top edges of every cell.
            pManager.AddCurveParameter("#1 Curve(s)", "C1", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            // This list supplies the right and left edges of every cell.
            pManager.AddCurveParameter("#2 Curve(s)", "C2", "List of Custom Curves (of any Degree) [Curves Will Be Aligned/Mapped Respectively on Grid Edges and will Tween among themselves] \nPreferably input atleast 2 Curves", GH_ParamAccess.list);
            // Defaults to a single point at the world origin, so distances can be measured even
            // without user points.
            pManager.AddPointParameter("Meta Points", "MP", "Point(s) to manipulate Pattern-Metamorphosis (Similar to Attractor Points)", GH_ParamAccess.list, new List<Point3d>() { new Point3d(0,0,0) });
            pManager.AddIntegerParameter("Extend X", "Ex", "Number of Grid Cells in Base Plane X direction", GH_ParamAccess.item, 4);
            pManager.AddIntegerParameter("Extend Y", "Ey", "Number of Grid Cells in Base Plane Y direction", GH_ParamAccess.item, 4);
            // Edge length of every square cell; all curves are later scaled so their start-to-end
            // distance equals it.
            pManager.AddNumberParameter("Size", "S", "Size of Grid Cells", GH_ParamAccess.item, 1);

        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            // One list output holding the joined outlines, in the same row-by-row order as the
            // cells.
            pManager.AddCurveParameter("Curves", "C", "Escherized! Network of Curves [Deformation Parquet]", GH_ParamAccess.list);

        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // ArabesquePattern.Time is used only through TimeChecking and GetMessage; when
            // TimeChecking returns false the component posts the warning and produces no output.
            ArabesquePattern.Time demo = new ArabesquePattern.Time();
            var expired = demo.TimeChecking();
            if (!expired)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, demo.GetMessage());
            }
            else
            {

                Plane baseP = new Plane();
                double cell_size = 1.0;
                int x_direction = 5;
                int y_direction = 5;

                List<Point3d> MetaPoints = new List<Point3d>();
                List<Curve> InputCurves1 = new List<Curve>();
                List<Curve> InputCurves2 = new List<Curve>();

                // Each read stops the solve early, with no output, when Grasshopper reports it
                // could not supply that input.
                if (!DA.GetData(0, ref baseP)) return;
                if (!DA.GetDataList(1, InputCurves1)) return;
                if (!DA.GetDataList(2, InputCurves2)) return;
                if (!DA.GetDataList(3, MetaPoints)) return;
                if (!DA.GetData(4, ref x_direction)) return;
                if (!DA.GetData(5, ref y_direction)) return;
                if (!DA.GetData(6, ref cell_size)) return;


                // Corners in the order origin, +X, +X+Y, +Y, origin; repeating the origin closes
                // the square, and this order fixes the segment indices used later: 0 bottom, 1
                // right, 2 top, 3 left, running counterclockwise about the plane normal.
                Point3d[] pt = new Point3d[5];
                pt[0] = baseP.Origin;
                pt[1] = pt[0] + baseP.XAxis * cell_size;
                pt[3] = pt[0] + baseP.YAxis * cell_size;
                pt[2] = pt[0] + baseP.XAxis * cell_size + baseP.YAxis * cell_size;
                pt[4] = baseP.Origin;

                Polyline qua = new Polyline(pt);

                //generate cells

                List<Polyline> cells = new List<Polyline>();

                // Cells are added row by row, so a cell's index is j * Ex + i; with Ex = 4, cell 5
                // is the second cell of the second row.
                for (int j = 0; j < y_direction; j++)
                {
                    for (int i = 0; i < x_direction; i++)
                    {
                        // Each copy is shifted by whole cell sizes along the plane axes, so
                        // neighbouring cells share edges.
                        Transform trans = Transform.Translation(baseP.XAxis * cell_size * i + baseP.YAxis * cell_size * j);
                        Polyline res = qua.Duplicate();
                        res.Transform(trans);
                        cells.Add(res);
                    }

                }
                #region meta display creator
                // Falls back to the world origin so each edge still gets a distance-based sum
                // instead of every sum being zero.
                if (MetaPoints.Count < 1)
                {
                    MetaPoints.Add(new Point3d(0, 0, 0));
                }

                // Both arrays are indexed [cell, edge] with the edge index following GetSegments
                // order, so Mtrans[i, 0] belongs to the bottom edge of cell i.
                double[,] Mdist = new double[cells.Count, 4];
                double[,] Mtrans = new double[cells.Count, 4];

                for (int i = 0; i < cells.Count; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        double s = 0;
                        foreach (Point3d p in MetaPoints)
                        {
                            // Sums the distances from every meta point to the edge midpoint; two
                            // points at distances 1 and 3 give 4. The top edge of one cell and the
                            // bottom edge of the cell above share a midpoint, so they get matching
                            // sums and later matching tween parameters.
                            s = s + p.DistanceTo(cells[i].GetSegments()[j].PointAt(0.5));
                        }
                        Mdist[i, j] = s;
                    }
                }

                //find max and min

                double max = Mdist[0, 0];
                // Minimum and maximum are seeded from the first entry and widened over every edge
                // of every cell.
                double min = Mdist[0, 0];

                for (int i = 0; i < cells.Count; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        if (Mdist[i, j] > max)
                        {
                            max = Mdist[i, j];
                        }
                        if (Mdist[i, j] < min)
                        {
                            min = Mdist[i, j];
                        }
                    }
                }

                double range = max - min;

                for (int i = 0; i < cells.Count; i++)
                {
                    for (int j = 0; j < 4; j++)
                    {
                        // This normalises each summed distance into 0..1 across the whole grid.
                        // With min 2 and max 6, a value of 5 gives 0.75, which is then used as the
                        // tween parameter for that edge. When every sum is equal, every edge takes 0.
                        Mtrans[i, j] = max == min ? 0 : (Mdist[i, j] - min) / (max - min);
                    }

                }
                #endregion

                // Curves are produced only when both lists hold at least one curve; otherwise the
                // output stays empty.
                if (InputCurves1.Count > 0 && InputCurves2.Count>0)
                {

                    List<Curve> pat = new List<Curve>();
                    // A single curve is listed twice so TweenCurve has two curves to blend
                    // between, and every edge fed by that list gets the same shape.
                    if (InputCurves1.Count == 1)
                    {
                        InputCurves1.Add(InputCurves1[0]);
                    }
                    if (InputCurves2.Count == 1)
                    {
                        InputCurves2.Add(InputCurves2[0]);
                    }
                    List<Line> lines = new List<Line>();
                    lines.AddRange(cells[0].GetSegments());

                    // 新建两个列表，用于重新修改两组主图形的大小和方向位置
                    List<Curve> listCrv1 = new List<Curve>();
                    List<Curve> listCrv2 = new List<Curve>();

                    // 修改动态网格单元里的主图形的大小和方向位置
                    foreach (Curve crv in InputCurves1)
                    {
                        Curve[] crv1 = new Curve[2];
                        // A degree-1 curve with three Greville points is a two-segment polyline.
                        // The midpoint of its first segment is inserted, so (0,0), (1,1), (2,0)
                        // becomes (0,0), (0.5,0.5), (1,1), (2,0). Its middle segment then touches
                        // neither end, which is the kind of segment whose endpoints TweenCurve
                        // records as split parameters.
                        if (crv.Degree == 1 && crv.ToNurbsCurve().GrevillePoints().Count == 3)
                        {
                            Point3d p1 = crv.ToNurbsCurve().GrevillePoints()[0];
                            Point3d p2 = (crv.ToNurbsCurve().GrevillePoints()[0] + crv.ToNurbsCurve().GrevillePoints()[1]) / 2;
                            Point3d p3 = crv.ToNurbsCurve().GrevillePoints()[1];
                            Point3d p4 = crv.ToNurbsCurve().GrevillePoints()[2];
                            List<Point3d> currentCrv = new List<Point3d> { p1, p2, p3, p4 };
                            PolylineCurve Curv = new PolylineCurve(currentCrv);
                            crv1[0] = Curv.ToNurbsCurve();
                        }
                        else
                        {
                            // Other curves are copied, so the scaling below does not change the
                            // caller's geometry.
                            crv1[0] = crv.DuplicateCurve();
                        }

                        double dis = crv1[0].PointAtStart.DistanceTo(crv1[0].PointAtEnd);
                        // Scales so the start-to-end distance equals the cell size: a chord of 4
                        // with cell size 1 gives a factor of 0.25. The scale is centred on the
                        // world origin, so the curve also moves; the plane-to-plane transform in
                        // the cell loop places it on its edge.
                        double UnifiedScale = cell_size / dis;
                        crv1[0].Scale(UnifiedScale);
                        listCrv1.Add(crv1[0]);
                    }
                    // 将重设置大小和方向位置后的图形放入
                    InputCurves1.Clear();
                    // The list now holds the scaled copies in input order, which is the order
                    // TweenCurve blends through.
                    InputCurves1.AddRange(listCrv1);
                    listCrv1.Clear();

                    // 修改动态网格单元里的主图形的大小和方向位置
                    foreach (Curve crv in InputCurves2)
                    {
                        // Same rebuild, copy and chord scaling as for the first list.
                        Curve[] crv1 = new Curve[1];
                        if (crv.Degree == 1 && crv.ToNurbsCurve().GrevillePoints().Count == 3)
                        {
                            Point3d p1 = crv.ToNurbsCurve().GrevillePoints()[0];
                            Point3d p2 = (crv.ToNurbsCurve().GrevillePoints()[0] + crv.ToNurbsCurve().GrevillePoints()[1]) / 2;
                            Point3d p3 = crv.ToNurbsCurve().GrevillePoints()[1];
                            Point3d p4 = crv.ToNurbsCurve().GrevillePoints()[2];
                            List<Point3d> currentCrv = new List<Point3d> { p1, p2, p3, p4 };
                            PolylineCurve Curv = new PolylineCurve(currentCrv);
                            crv1[0] = Curv.ToNurbsCurve();
                        }
                        else
                        {
                            crv1[0] = crv.DuplicateCurve();
                        }

                        double dis = crv1[0].PointAtStart.DistanceTo(crv1[0].PointAtEnd);
                        double UnifiedScale = cell_size / dis;
                        crv1[0].Scale(UnifiedScale);
                        listCrv2.Add(crv1[0]);
                    }
                    // 将重设置大小和方向位置后的图形放入
                    InputCurves2.Clear();
                    InputCurves2.AddRange(listCrv2);
                    listCrv2.Clear();

                    // 将主曲线按长度排序
                    double[] list1 = new double[InputCurves1.Count];
                    for (int i = 0; i < InputCurves1.Count; i++)
                    {
                        list1[i] = InputCurves1[i].GetLength();
                    }
                    Curve[] crv1List = InputCurves1.ToArray();
                    // Sorting with length keys reorders the array from shortest to longest,
                    // leaving the longest curve last; only that curve's plane is used, and
                    // InputCurves1 keeps its own order.
                    Array.Sort(list1, crv1List);
                    int num1 = InputCurves1.Count - 1;
                    // The plane of the longest curve supplies the normal used to build a
                    // perpendicular for every curve of this list in the cell loop.
                    crv1List[num1].ToNurbsCurve().TryGetPlane(out Plane basePlane1);

                    // 将主曲线按长度排序
                    double[] list2 = new double[InputCurves2.Count];
                    for (int i = 0; i < InputCurves2.Count; i++)
                    {
                        list2[i] = InputCurves2[i].GetLength();
                    }
                    Curve[] crv2List = InputCurves2.ToArray();
                    Array.Sort(list2, crv2List);
                    int num2 = InputCurves2.Count - 1;
                    // The same is done for the second list; basePlane2 serves the right and left
                    // edges.
                    crv2List[num2].ToNurbsCurve().TryGetPlane(out Plane basePlane2);

                    List<Curve> CrvSet = new List<Curve>();
                    for (int i = 0; i < cells.Count; i++)
                    {
                        List<Line> curLines = new List<Line>();
                        List<Curve> res = new List<Curve>();
                        curLines.AddRange(cells[i].GetSegments());

                        // 第一个
                        //从生成的网格中取出并调整大小和方向
                        Curve curCrv1 = TweenCurve(InputCurves1, Mtrans[i, 0], 6, 3);
                        double dis1 = curCrv1.PointAtStart.DistanceTo(curCrv1.PointAtEnd);
                        double num_1 = cell_size / dis1;
                        curCrv1.Scale(num_1);

                        Vector3d z = new Vector3d(curCrv1.PointAtEnd - curCrv1.PointAtStart);
                        Vector3d x = z;
                        x.Rotate(Math.PI / 2, basePlane1.ZAxis);
                        // Plane(origin, xDirection, yDirection) uses z as the X axis despite its
                        // name, so this source plane starts at the curve start, points along its
                        // chord and has its Y axis a quarter turn around basePlane1's normal.
                        Plane p1 = new Plane(curCrv1.PointAtStart, z, x);

                        Vector3d z1 = new Vector3d(curLines[0].To - curLines[0].From);
                        Vector3d x1 = z1;
                        x1.Rotate(Math.PI / 2, baseP.ZAxis);
                        // Target plane at the start of the bottom edge, with X along the edge;
                        // PlaneToPlane then carries the curve start to the edge start and the
                        // curve end to the edge end.
                        Plane p2 = new Plane(curLines[0].From, z1, x1);

                        Curve newCrv1 = curCrv1.DuplicateCurve();
                        Transform trans1 = Transform.PlaneToPlane(p1, p2);
                        newCrv1.Transform(trans1);
                        res.Add(newCrv1);
                        CrvSet.Add(newCrv1);

                        // 第二个
                        //从生成的网格中取出并调整大小和方向
                        Curve curCrv2 = TweenCurve(InputCurves2, Mtrans[i, 1], 6, 3);
                        double dis2 = curCrv2.PointAtStart.DistanceTo(curCrv2.PointAtEnd);
                        double num_2 = cell_size / dis2;
                        curCrv2.Scale(num_2);

                        Vector3d z222 = new Vector3d(curCrv2.PointAtEnd - curCrv2.PointAtStart);
                        Vector3d x222 = z222;
                        x222.Rotate(Math.PI / 2, basePlane2.ZAxis);
                        Plane p222 = new Plane(curCrv2.PointAtStart, z222, x222);

                        Vector3d z2 = new Vector3d(curLines[1].To - curLines[1].From);
                        Vector3d x2 = z2;
                        x2.Rotate(Math.PI / 2, baseP.ZAxis);
                        Plane p3 = new Plane(curLines[1].From, z2, x2);

                        Curve newCrv2 = curCrv2.DuplicateCurve();
                        Transform trans2 = Transform.PlaneToPlane(p222, p3);
                        newCrv2.Transform(trans2);
                        res.Add(newCrv2);
                        CrvSet.Add(newCrv2);

                        // 第三个
                        //从生成的网格中取出并调整大小和方向
                        Curve curCrv3 = TweenCurve(InputCurves1, Mtrans[i, 2], 6, 3);
                        double dis3 = curCrv3.PointAtStart.DistanceTo(curCrv3.PointAtEnd);
                        double num_3 = cell_size / dis3;
                        curCrv3.Scale(num_3);

                        // Top edge: the source plane sits at the curve end with X pointing back
                        // toward the start, so the curve end lands on the +X+Y corner and the
                        // curve start on the +Y corner. The curve becomes a translated copy of
                        // where the same curve would sit on a bottom edge, so this edge coincides
                        // with the bottom edge of the cell above.
                        Vector3d z33 = new Vector3d(curCrv3.PointAtStart - curCrv3.PointAtEnd);
                        Vector3d x33 = z33;
                        x33.Rotate(Math.PI / 2, basePlane1.ZAxis);
                        Plane p33 = new Plane(curCrv3.PointAtEnd, z33, x33);

                        Vector3d z3 = new Vector3d(curLines[2].To - curLines[2].From);
                        Vector3d x3 = z3;
                        x3.Rotate(Math.PI / 2, baseP.ZAxis);
                        Plane p4 = new Plane(curLines[2].From, z3, x3);

                        Curve newCrv3 = curCrv3.DuplicateCurve();
                        Transform trans3 = Transform.PlaneToPlane(p33, p4);
                        newCrv3.Transform(trans3);
                        res.Add(newCrv3);
                        CrvSet.Add(newCrv3);

                        // 第四个
                        //从生成的网格中取出并调整大小和方向
                        Curve curCrv4 = TweenCurve(InputCurves2, Mtrans[i, 3], 6, 3);
                        double dis4 = curCrv4.PointAtStart.DistanceTo(curCrv4.PointAtEnd);
                        double num_4 = cell_size / dis4;
                        curCrv4.Scale(num_4);

                        Vector3d z444 = new Vector3d(curCrv4.PointAtStart - curCrv4.PointAtEnd);
                        Vector3d x444 = z444;
                        x444.Rotate(Math.PI / 2, basePlane2.ZAxis);
                        Plane p444 = new Plane(curCrv4.PointAtEnd, z444, x444);

                        Vector3d z4 = new Vector3d(curLines[3].To - curLines[3].From);
                        Vector3d x4 = z4;
                        x4.Rotate(Math.PI / 2, baseP.ZAxis);
                        Plane p444444 = new Plane(curLines[3].From, z4, x4);

                        Curve newCrv4 = curCrv4.DuplicateCurve();
                        Transform trans4 = Transform.PlaneToPlane(p444, p444444);
                        newCrv4.Transform(trans4);
                        res.Add(newCrv4);
                        CrvSet.Add(newCrv4);


                        // JoinCurves links the four edge curves at their shared corners; every
                        // joined result is added, so a cell whose edges do not all connect
                        // contributes more than one curve.
                        pat.AddRange(Curve.JoinCurves(res));

                        res.Clear();

                        curLines.Clear();

                    }






                    DA.SetDataList(0, pat);
                }










            }



        }

        #region selfmade tools

        // 线自相交分割
        public List<Curve> SelfCrv(Curve x)
        {
            // 设置曲线的定义域
            x.Domain = new Interval(0, 1);

            // Splits a curve at its self-intersections, drops the pieces that close on themselves
            // and joins the rest; the domain was just reset to 0..1 on the passed curve itself.
            List<double> listNum = new List<double>();
            List<Curve> listCrv = new List<Curve>();
            List<Curve> latterList = new List<Curve>() ;
            List<Curve> resultCrvs = new List<Curve>();
            // 得到曲线自相交点
            CurveIntersections result = Intersection.CurveSelf(x, 0.01);

            // 加入曲线第一点
            listNum.Add(0);

            // 将自相交点的两个第一个参数加入
            for (int i = 0; i < result.Count; i++)
            {
                // Both parameters of each intersection event are appended in the order the events
                // are reported, between the leading 0 and the trailing 1.
                listNum.Add(result[i].ParameterA);
                listNum.Add(result[i].ParameterB);
            }

            // 加入曲线最后一点
            listNum.Add(1);

            // 根据参数分割线段
            for (int i = 0; i < listNum.Count - 1; i++)
            {
                // Each piece spans two consecutive entries; one crossing at 0.3 and 0.7 gives the
                // pieces 0..0.3, 0.3..0.7 and 0.7..1.
                listCrv.Add(x.Trim(listNum[i], listNum[i + 1]));
            }

            // 删除封闭曲线
            for (int i = 0; i < listCrv.Count; i++)
            {
                // The piece between the two parameters of a crossing starts and ends at the same
                // point, so it forms a loop and is left out.
                if (!listCrv[i].IsClosed)
                {
                    latterList.Add(listCrv[i]);
                }
            }

            // 再次拼接分割后的曲线，防止有共线段的情况出现
            resultCrvs.AddRange(Curve.JoinCurves(latterList));

            // May hold several curves when the remaining pieces do not all connect.
            return resultCrvs;
        }

        // 仅保留小数点后n位有效数字
        public double Round(double Number, double Scope)
        {
            // Rounds to the nearest multiple of Scope: Round(17, 5) gives 15 and Round(3.14159,
            // 0.01) gives about 3.14.
            double num1 = Number / Scope;
            double num2 = Math.Round(num1);
            return Scope * num2;
        }

        // 加权平均法
        public Point3d Av(Point3d a, Point3d b, double t)
        {
            // Linear blend: t = 0 returns a, t = 1 returns b, and t = 0.25 returns the point a
            // quarter of the way from a to b.
            var c = (1 - t) * a + t * b;
            return c;
        }

        // tween
        public Curve TweenCurve(List<Curve> InputCurves, double t, int Div, int Deg)
        {
            //修改所有曲线方向
            List<Curve> CurveList = new List<Curve>();
            // Reverses each curve whose start is farther from the first curve's start than its end
            // is, so all starts lie on the same side; Reverse acts on the listed object itself.
            for (int i = 0; i < InputCurves.Count; i++)
            {
                if (InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtStart) > InputCurves[0].PointAtStart.DistanceTo(InputCurves[i].PointAtEnd))
                {
                    Curve cur = InputCurves[i];
                    cur.Reverse();
                    CurveList.Add(cur);
                }
                else
                {
                    CurveList.Add(InputCurves[i]);
                }
            }
            InputCurves.Clear();
            InputCurves.AddRange(CurveList);
            CurveList.Clear();


            // 重设曲线edit点
            List<Curve> SplitC = new List<Curve>();
            foreach (Curve item in InputCurves)
            {
                // Setting every domain to 0..1 changes the curve objects in place so parameters
                // from different curves can be compared and shared.
                item.Domain = new Interval(0, 1);
                SplitC.Add(item);
            }



            HashSet<double> EditSet = new HashSet<double>();

            // 添加曲线编辑点列表
            List<double> jointList = new List<double>();

            foreach (Curve curve1 in SplitC)
            {
                List<Curve> newCurve1 = new List<Curve>();
                newCurve1.AddRange(curve1.DuplicateSegments());

                HashSet<Point3d> points = new HashSet<Point3d>();

                // 存储每个曲线上的非端点

                foreach (Curve curve2 in newCurve1)
                {
                    // Only segments touching neither end of the curve count; for the three-segment
                    // polylines built in SolveInstance this is the middle segment, whose two
                    // endpoints are the kinks.
                    if (curve2.PointAtStart != curve1.PointAtStart && curve2.PointAtEnd != curve1.PointAtStart && curve2.PointAtStart != curve1.PointAtEnd && curve2.PointAtEnd != curve1.PointAtEnd)
                    {
                        points.Add(curve2.PointAtStart);
                        points.Add(curve2.PointAtEnd);
                    }


                }

                foreach (Point3d i in points)
                {
                    Double point1;
                    // ClosestPoint turns each kink into its parameter on the 0..1 domain; the
                    // HashSet merges parameters that are exactly equal across curves.
                    curve1.ClosestPoint(i, out point1);
                    EditSet.Add(point1);
                }

                newCurve1.Clear();
                points.Clear();
            }

            // 该曲线上所有非端点的编辑点
            jointList.AddRange(EditSet);

            double[] nums1 = jointList.ToArray();

            // Sorted kink parameters from all curves; each curve with more than one segment is
            // split at all of them, so two kinks give three pieces.
            Array.Sort(nums1);
            // 将曲线按照分割点得到Edit点之间的曲线
            Curve[,] l = new Curve[SplitC.Count, nums1.Length + 1];
            List<double> list = new List<double>();
            // Evenly spaced parameters give single-segment curves the same piece count: with two
            // kinks the step is 1/3, listing 0, 1/3, 2/3 and, up to rounding, 1.
            for (double i = 0; i <= 1; i = i + 1.0 / (nums1.Length + 1))
            {
                list.Add(i);
            }
            for (int i = 0; i < SplitC.Count; i++)
            {
                List<Curve> c = new List<Curve>();
                // 首，尾端点是封闭曲线，必须加参数点
                if (SplitC[i].DuplicateSegments().Length > 1)
                {
                    c.AddRange(SplitC[i].Split(nums1));
                    for (int j = 0; j < c.Count; j++)
                    {
                        l[i, j] = c[j];
                    }

                }
                else
                {
                    c.AddRange(SplitC[i].Split(list));
                    for (int j = 0; j < c.Count; j++)
                    {
                        l[i, j] = c[j];
                    }

                }

                c.Clear();
            }

            //根据动态网格进一步细分为更多的点
            Point3d[,,] pt = new Point3d[SplitC.Count, nums1.Length + 1, Div + 1];
            // 将这些网格分成Div等份
            for (int i = 0; i < SplitC.Count; i++)
            {
                int num;
                // A closed curve contributes one piece fewer, so its last piece index is
                // nums1.Length - 1.
                if (SplitC[i].IsClosed)
                {
                    num = nums1.Length - 1;
                }
                else
                {
                    num = nums1.Length;
                }

                for (int j = 0; j <= num; j++)
                {
                    Point3d[] pt1 = new Point3d[Div + 1];
                    // Each piece is divided into Div equal-length parts, giving Div + 1 points
                    // including both ends; Div = 6 gives 7 points.
                    l[i, j].DivideByCount(Div, true, out pt1);

                    // 每个子网格的点集合
                    for (int k = 0; k <= Div; k++)
                    {
                        pt[i, j, k] = pt1[k];
                    }
                }
            }


            // 确定每根曲线的编辑点范围

            List<double> jointList2 = new List<double>();

            double num1 = InputCurves.Count - 1;
            for (int i = 0; i <= num1; i = i + 1)
            {
                // Places the input curves at evenly spaced keys; three curves get 0, 0.5 and 1.
                jointList2.Add(i / num1);
            }


            // 生成补间曲线
            List<Point3d> point3Ds = new List<Point3d>();
            List<Curve> Path1 = new List<Curve>();
            for (int i = 0; i <= nums1.Length; i++)
            {
                for (int j = 0; j <= Div; j++)
                {

                    for (int k = 0; k < InputCurves.Count; k++)
                    {
                        // Finds the neighbouring pair whose keys enclose t and blends their
                        // matching points; with keys 0, 0.5, 1 and t = 0.75 the pair is curves 1
                        // and 2, with local value (0.75 - 0.5) / 0.5 = 0.5.
                        if (t >= jointList2[k] && t <= jointList2[k + 1])
                        {
                            double time1 = (t - jointList2[k]) / (jointList2[k + 1] - jointList2[k]);
                            point3Ds.Add(Av(pt[k, i, j], pt[k + 1, i, j], time1));
                            break;
                        }
                    }

                }
                // The blended points of one piece are interpolated into a curve of degree Deg, and
                // the pieces are joined below into one curve.
                Path1.Add(Curve.CreateInterpolatedCurve(point3Ds, Deg));

                point3Ds.Clear();
            }
            Curve[] Path2 = Curve.JoinCurves(Path1);

            // At the ends of the range the input curve object itself is returned, with its
            // orientation and 0..1 domain from above, instead of a rebuilt blend; in SolveInstance
            // the edges with the smallest and largest distance sums take these values.
            if (t == 0)
            {
                return InputCurves[0];
            }
            else if (t == 1)
            {
                return InputCurves[InputCurves.Count - 1];
            }
            else
            {
                return Path2[0];
            }
        }
        #endregion


        /// <summary>
        /// Icon shown on the component, read from the project's resources.
        /// </summary>
        protected override Bitmap Icon
        {
            get
            {
                return Resources.DEF_ESH01;
            }
        }

        /// <summary>
        /// Places the component in the secondary section of its subcategory panel.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.secondary;

        public override Guid ComponentGuid
        {
            // Grasshopper identifies the component in saved definitions by this GUID, so changing
            // it breaks files that already use the component.
            get { return new Guid("72fa0534-7b26-40ac-8543-46c8e7166a85"); }
        }
    }
}
