using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Numerics;
using Dwg2Ugm.Src.CGAL;
using Gssoft.Gscad.Geometry;
using Xunit;

namespace Dwg2Ugm.Tests
{
    [Collection("PlugIn")]
    public class StraightSkeletonTests
    {
        // TestCGAL typed in gcad.exe computes the skeleton of its notched rectangle.
        [Fact]
        public void TestCGAL_RunsInCad()
        {
            using (var site = new CadSite("Debug"))
            {
                string output = site.Gcad("TestCGAL", "quit");
                Assert.Contains("Command: TestCGAL", output);
                Assert.DoesNotContain("Exception", output);
            }
        }

        // A large region of long thin loops (spokes about 200 * sqrt 2 / 2, skeleton over 3 times that) or a small
        // region of flat loops counts; too little area (each loop's area with its closing edge), too long spokes, or too
        // few long loops do not.
        [Fact]
        public void StraightSkeletonEncap_LargeThinOrSmallFlatRegions()
        {
            var strips = new List<List<LineSegment3d>> { Skeletons.Box(0, 200, 12000), Skeletons.Box(1000, 200, 12000), Skeletons.Box(2000, 200, 12000) };
            Assert.True(EncapStraightSkeleton.StraightSkeletonEncap(strips));
            Assert.True(EncapStraightSkeleton.StraightSkeletonEncap(new List<List<LineSegment3d>> { Skeletons.Box(0, 200, 200), Skeletons.Box(500, 200, 260) }));

            Assert.False(EncapStraightSkeleton.StraightSkeletonEncap(new List<List<LineSegment3d>> { Skeletons.Box(0, 160, 12000), Skeletons.Box(1000, 160, 12000) }));
            Assert.False(EncapStraightSkeleton.StraightSkeletonEncap(new List<List<LineSegment3d>> { Skeletons.Box(0, 5000, 5000) }));
            strips.Add(Skeletons.Box(3000, 200, 200));
            Assert.False(EncapStraightSkeleton.StraightSkeletonEncap(strips));
        }

        // Skeleton, spokes and borders of convex shapes (edge events only), of the L and U (reflex vertices meeting
        // the opposite corners) and of a V notch whose tip splits the bottom edge's wavefront.
        [Fact]
        public void Generate_Shapes()
        {
            // Rectangle, given clockwise with its closing point: one ridge, two spokes to each end.
            var s = StraightSkeleton.Generate(Skeletons.Pts(0, 0, 0, 2, 4, 2, 4, 0, 0, 0));
            Assert.Equal("1,1-3,1", Skeletons.Segs(s.Skeleton));
            Assert.Equal("0,0-1,1 0,2-1,1 3,1-4,0 3,1-4,2", Skeletons.Segs(s.Spokes));
            Assert.Equal("0,0-0,2 0,0-4,0 0,2-4,2 4,0-4,2", Skeletons.Segs(s.Borders));

            // Square and triangle: every spoke ends in the centre (the triangle's incentre), no skeleton edge.
            s = StraightSkeleton.Generate(Skeletons.Pts(0, 0, 2, 0, 2, 2, 0, 2));
            Assert.Empty(s.Skeleton);
            Assert.Equal("0,0-1,1 0,2-1,1 1,1-2,0 1,1-2,2", Skeletons.Segs(s.Spokes));
            s = StraightSkeleton.Generate(Skeletons.Pts(0, 0, 4, 0, 0, 3));
            Assert.Empty(s.Skeleton);
            Assert.Equal("0,0-1,1 0,3-1,1 1,1-4,0", Skeletons.Segs(s.Spokes));

            // L and U: the arms' ridges join where the reflex vertices end.
            s = StraightSkeleton.Generate(Skeletons.Pts(0, 0, 2, 0, 2, 1, 1, 1, 1, 2, 0, 2));
            Assert.Equal("0.5,0.5-0.5,1.5 0.5,0.5-1.5,0.5", Skeletons.Segs(s.Skeleton));
            Assert.Equal(6, s.Spokes.Count);
            Assert.Equal(new Vector2(0.5f, 0.5f), s.Spokes.Single(e => e.Start.Position == new Vector2(1, 1)).End.Position);
            s = StraightSkeleton.Generate(Skeletons.Pts(0, 0, 6, 0, 6, 4, 4, 4, 4, 2, 2, 2, 2, 4, 0, 4));
            Assert.Equal("1,1-1,3 1,1-5,1 5,1-5,3", Skeletons.Segs(s.Skeleton));
            Assert.Equal("1,1-2,2 4,2-5,1", Skeletons.Segs(s.Spokes.Where(e => e.Start.Position.Y == 2)));

            // V notch: the tip (5,1) runs down at sqrt 10 and splits the bottom edge at y = 1 / (1 + sqrt 10); each half
            // then closes on its ridge at y = 2.
            s = StraightSkeleton.Generate(Skeletons.Pts(0, 0, 10, 0, 10, 4, 6, 4, 5, 1, 4, 4, 0, 4));
            var split = s.Spokes.Single(e => e.Start.Position == new Vector2(5, 1)).End;
            Assert.Equal(1 / (1 + Math.Sqrt(10)), split.Position.Y, 5);
            Assert.Equal(5, split.Position.X, 5);
            Assert.Equal(3, split.Edges.Count);
            Assert.Equal("2,2-2.558,2 2.558,2-5,0.24 5,0.24-7.442,2 7.442,2-8,2", Skeletons.Segs(s.Skeleton));
            Assert.Equal(7, s.Spokes.Count);
        }
    }

    // Helpers outside the test class: the runner reads every test class method's signature before the plug-in's
    // assembly can be resolved.
    internal static class Skeletons
    {
        public static List<Vector2> Pts(params float[] xy)
        {
            var pts = new List<Vector2>();
            for (int i = 0; i < xy.Length; i += 2)
            {
                pts.Add(new Vector2(xy[i], xy[i + 1]));
            }
            return pts;
        }

        // A w x h box at (x, 50000), as the closed line-segment loop a drawing gives.
        public static List<LineSegment3d> Box(double x, double w, double h)
        {
            double y = 50000;
            var p = new[] { new Point3d(x, y, 0), new Point3d(x, y + h, 0), new Point3d(x + w, y + h, 0), new Point3d(x + w, y, 0) };
            return Enumerable.Range(0, 4).Select(i => new LineSegment3d(p[i], p[(i + 1) % 4])).ToList();
        }

        // Edges as sorted "x,y-x,y" with each edge's ends in order, coordinates to 3 decimals.
        public static string Segs(IEnumerable<Edge> edges)
        {
            Func<Vector2, string> pt = v => Math.Round(v.X, 3).ToString(CultureInfo.InvariantCulture) + "," + Math.Round(v.Y, 3).ToString(CultureInfo.InvariantCulture);
            return string.Join(" ", edges.Select(e => new[] { pt(e.Start.Position), pt(e.End.Position) }.OrderBy(t => t, StringComparer.Ordinal))
                .Select(t => string.Join("-", t)).OrderBy(t => t, StringComparer.Ordinal));
        }
    }
}
