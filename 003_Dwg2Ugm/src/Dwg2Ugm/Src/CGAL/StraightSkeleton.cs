using System;
using System.Collections.Generic;
using System.Numerics;

namespace Dwg2Ugm.Src.CGAL
{
    /// <summary>
    /// 直骨架：the straight skeleton of a simple polygon. The outline (the wavefront) moves inwards at unit speed, every
    /// edge parallel to itself; each wavefront vertex runs along the bisector of its two edges. The wavefront changes at
    /// events: an edge event (a wavefront edge shrinks to nothing and its two vertices become one) and a split event (a
    /// reflex vertex runs into an edge, or into another vertex, of its own wavefront and cuts it in two). The paths of the
    /// wavefront vertices are the skeleton: those starting at the outline are the spokes, the others the skeleton edges.
    /// </summary>
    public class StraightSkeleton
    {
        private readonly List<Edge> skeleton = new List<Edge>();
        private readonly List<Edge> spokes = new List<Edge>();
        private readonly List<Edge> borders = new List<Edge>();

        /// <summary>
        /// 骨骼线：edges between skeleton nodes
        /// </summary>
        public IReadOnlyList<Edge> Skeleton => skeleton;

        /// <summary>
        /// 辐射线：one edge from each outline vertex to the skeleton
        /// </summary>
        public IReadOnlyList<Edge> Spokes => spokes;

        /// <summary>
        /// 轮廓边：the outline's edges, in the outline's order
        /// </summary>
        public IReadOnlyList<Edge> Borders => borders;

        private StraightSkeleton()
        {
        }

        /// <summary>
        /// 生成直骨架
        /// </summary>
        /// <param name="outline">vertices of a simple polygon, either winding, without or with a repeated closing point</param>
        /// <param name="holes">holes are not handled: null or empty</param>
        public static StraightSkeleton Generate(List<Vector2> outline, List<List<Vector2>> holes = null)
        {
            if (outline == null)
            {
                throw new ArgumentNullException(nameof(outline));
            }
            if (holes != null && holes.Count > 0)
            {
                throw new NotSupportedException("StraightSkeleton: polygons with holes are not handled.");
            }
            var result = new StraightSkeleton();
            new Wavefront(result).Run(outline);
            return result;
        }

        /// <summary>
        /// Double precision 2D point / vector for the computation.
        /// </summary>
        private struct P
        {
            public readonly double X;
            public readonly double Y;

            public P(double x, double y)
            {
                X = x;
                Y = y;
            }

            public static P operator +(P a, P b) => new P(a.X + b.X, a.Y + b.Y);
            public static P operator -(P a, P b) => new P(a.X - b.X, a.Y - b.Y);
            public static P operator *(P a, double k) => new P(a.X * k, a.Y * k);
            public double Dot(P b) => X * b.X + Y * b.Y;
            public double Cross(P b) => X * b.Y - Y * b.X;
            public double Length => Math.Sqrt(X * X + Y * Y);
        }

        /// <summary>
        /// A vertex of the moving wavefront: it lies where the offset lines of the contour edges EdgeL (before it) and
        /// EdgeR (after it) meet. Prev/Next link the vertices of one wavefront loop (the inside lies to the left).
        /// </summary>
        private class Wave
        {
            public P Pos;
            public P Vel;
            public int EdgeL;
            public int EdgeR;
            public Vertex Node;
            public bool FromOutline;
            public Wave Prev;
            public Wave Next;
            public int Loop;
        }

        private class Wavefront
        {
            private readonly StraightSkeleton result;
            private readonly List<Wave> alive = new List<Wave>();
            private readonly List<KeyValuePair<P, Vertex>> nodesNow = new List<KeyValuePair<P, Vertex>>();
            private P[] lineP;
            private P[] lineD;
            private P[] lineN;
            private double eps;
            private double now;

            public Wavefront(StraightSkeleton result)
            {
                this.result = result;
            }

            public void Run(List<Vector2> outline)
            {
                // Outline points; repeated neighbours and the closing point are dropped.
                var pts = new List<P>();
                double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
                foreach (var v in outline)
                {
                    minX = Math.Min(minX, v.X);
                    minY = Math.Min(minY, v.Y);
                    maxX = Math.Max(maxX, v.X);
                    maxY = Math.Max(maxY, v.Y);
                }
                // Tolerance for points that meet: a ten-millionth of the outline's size, or some float steps of its
                // coordinates where they lie far from the origin.
                eps = Math.Max(Math.Max(maxX - minX, maxY - minY) * 1e-7, Math.Max(Math.Max(-minX, maxX), Math.Max(-minY, maxY)) * 4e-6);
                foreach (var v in outline)
                {
                    var p = new P(v.X, v.Y);
                    if (pts.Count == 0 || (p - pts[pts.Count - 1]).Length > eps)
                    {
                        pts.Add(p);
                    }
                }
                while (pts.Count > 1 && (pts[0] - pts[pts.Count - 1]).Length <= eps)
                {
                    pts.RemoveAt(pts.Count - 1);
                }
                int n = pts.Count;
                if (n < 3 || eps <= 0)
                {
                    throw new ArgumentException("StraightSkeleton: the outline needs at least 3 distinct points.");
                }

                var nodes = new Vertex[n];
                double area2 = 0;
                for (int i = 0; i < n; i++)
                {
                    nodes[i] = new Vertex(new Vector2((float)pts[i].X, (float)pts[i].Y));
                    area2 += pts[i].Cross(pts[(i + 1) % n]);
                }
                for (int i = 0; i < n; i++)
                {
                    result.borders.Add(Edge.Create(nodes[i], nodes[(i + 1) % n], EdgeType.Border));
                }

                // Contour edges walked counter-clockwise, so the inside is left of each: edge k runs from contour point k
                // to k + 1, its offset line at time t is { x : (x - lineP[k]) . lineN[k] = t }.
                var order = new int[n];
                for (int k = 0; k < n; k++)
                {
                    order[k] = area2 > 0 ? k : n - 1 - k;
                }
                lineP = new P[n];
                lineD = new P[n];
                lineN = new P[n];
                for (int k = 0; k < n; k++)
                {
                    P a = pts[order[k]], b = pts[order[(k + 1) % n]];
                    P d = (b - a) * (1 / (b - a).Length);
                    lineP[k] = a;
                    lineD[k] = d;
                    lineN[k] = new P(-d.Y, d.X);
                }
                var waves = new Wave[n];
                for (int k = 0; k < n; k++)
                {
                    waves[k] = new Wave { Pos = pts[order[k]], EdgeL = (k + n - 1) % n, EdgeR = k, Node = nodes[order[k]], FromOutline = true };
                    alive.Add(waves[k]);
                }
                for (int k = 0; k < n; k++)
                {
                    waves[k].Next = waves[(k + 1) % n];
                    waves[k].Prev = waves[(k + n - 1) % n];
                    SetVelocity(waves[k]);
                }

                double after = double.NegativeInfinity;
                for (int guard = 0; alive.Count > 0; guard++)
                {
                    double t = guard < 100 + 10 * n * n ? NextEventTime(after) : double.PositiveInfinity;
                    if (double.IsPositiveInfinity(t))
                    {
                        // No further event (only on numerically broken input): each loop ends at its centre.
                        while (alive.Count > 0)
                        {
                            CollapseLoop(LoopOf(alive[0]), true);
                        }
                        break;
                    }
                    foreach (var w in alive)
                    {
                        w.Pos = w.Pos + w.Vel * (t - now);
                    }
                    now = t;
                    nodesNow.Clear();
                    // An event time that changed nothing is not taken again.
                    after = Resolve() ? double.NegativeInfinity : t;
                }
            }

            /// <summary>
            /// Velocity of the meeting point of the offset lines of EdgeL and EdgeR (unit speed towards each line).
            /// </summary>
            private void SetVelocity(Wave w)
            {
                P nl = lineN[w.EdgeL], nr = lineN[w.EdgeR];
                double c = 1 + nl.Dot(nr);
                w.Vel = c > 1e-12 ? (nl + nr) * (1 / c) : new P(0, 0);
            }

            private bool IsReflex(Wave w)
            {
                return lineD[w.EdgeL].Cross(lineD[w.EdgeR]) < -1e-12;
            }

            /// <summary>
            /// Earliest edge or split event after the given time, from the wavefront as it is now.
            /// </summary>
            private double NextEventTime(double after)
            {
                NumberLoops();
                double best = double.PositiveInfinity;
                foreach (var v in alive)
                {
                    // Edge event: the wavefront edge v - v.Next shrinks to nothing.
                    Wave u = v.Next;
                    P d = lineD[v.EdgeR];
                    double len = (u.Pos - v.Pos).Dot(d);
                    double rate = (u.Vel - v.Vel).Dot(d);
                    if (rate < -1e-12)
                    {
                        Consider(ref best, now + Math.Max(0, -len / rate), after);
                    }
                }
                foreach (var v in alive)
                {
                    if (!IsReflex(v))
                    {
                        continue;
                    }
                    // Split event: reflex vertex v reaches the wavefront edge u - u.Next of its own loop.
                    foreach (var u in alive)
                    {
                        int e = u.EdgeR;
                        if (u.Loop != v.Loop || u == v || u.Next == v || e == v.EdgeL || e == v.EdgeR)
                        {
                            continue;
                        }
                        double ahead = (v.Pos - lineP[e]).Dot(lineN[e]) - now;
                        double closing = 1 - v.Vel.Dot(lineN[e]);
                        if (closing <= 1e-12 || ahead < -eps / 2)
                        {
                            continue;
                        }
                        double t = now + Math.Max(0, ahead) / closing;
                        if (t >= best || t <= after)
                        {
                            continue;
                        }
                        double s = (v.Pos + v.Vel * (t - now)).Dot(lineD[e]);
                        double s0 = (u.Pos + u.Vel * (t - now)).Dot(lineD[e]);
                        double s1 = (u.Next.Pos + u.Next.Vel * (t - now)).Dot(lineD[e]);
                        if (s >= s0 - eps / 2 && s <= s1 + eps / 2)
                        {
                            best = t;
                        }
                    }
                }
                return best;
            }

            private static void Consider(ref double best, double t, double after)
            {
                if (t > after && t < best)
                {
                    best = t;
                }
            }

            /// <summary>
            /// Carries out every event at the current time, until the wavefront has none left here.
            /// </summary>
            private bool Resolve()
            {
                bool any = false;
                var created = new List<Wave>();
                bool changed = true;
                while (changed)
                {
                    changed = false;
                    NumberLoops();
                    var seen = new HashSet<int>();
                    foreach (var start in alive.ToArray())
                    {
                        if (!seen.Add(start.Loop))
                        {
                            continue;
                        }
                        var loop = LoopOf(start);
                        if (loop.Count <= 2)
                        {
                            CollapseLoop(loop, false);
                            changed = true;
                        }
                        else
                        {
                            changed = TryEdgeEvent(loop, created) || TrySplitEvent(loop, created) || TryFold(loop, created);
                        }
                        if (changed)
                        {
                            any = true;
                            break;
                        }
                    }
                }
                foreach (var w in created)
                {
                    // A new vertex sits where its two lines meet, when that is as near as the events that made it.
                    if (Meet(w, out P at) && (at - w.Pos).Length <= 10 * eps)
                    {
                        w.Pos = at;
                    }
                    SetVelocity(w);
                }
                return any;
            }

            /// <summary>
            /// Where the offset lines of the vertex's two edges meet now (false for parallel lines).
            /// </summary>
            private bool Meet(Wave w, out P at)
            {
                P nl = lineN[w.EdgeL], nr = lineN[w.EdgeR];
                double det = nl.Cross(nr);
                double cl = now + lineP[w.EdgeL].Dot(nl), cr = now + lineP[w.EdgeR].Dot(nr);
                at = new P((cl * nr.Y - cr * nl.Y) / det, (nl.X * cr - nr.X * cl) / det);
                return Math.Abs(det) > 1e-12;
            }

            /// <summary>
            /// Neighbouring vertices that have met become one vertex (or the loop ends there).
            /// </summary>
            private bool TryEdgeEvent(List<Wave> loop, List<Wave> created)
            {
                foreach (var v in loop)
                {
                    if (Dist(v, v.Next) > eps)
                    {
                        continue;
                    }
                    Wave first = v, last = v.Next;
                    while (first.Prev != last && Dist(first.Prev, first) <= eps)
                    {
                        first = first.Prev;
                    }
                    while (last.Next != first && Dist(last, last.Next) <= eps)
                    {
                        last = last.Next;
                    }
                    if (last.Next == first)
                    {
                        CollapseLoop(loop, true);
                        return true;
                    }
                    var run = new List<Wave>();
                    var sum = new P(0, 0);
                    for (var w = first; ; w = w.Next)
                    {
                        run.Add(w);
                        sum = sum + w.Pos;
                        if (w == last)
                        {
                            break;
                        }
                    }
                    P at = sum * (1.0 / run.Count);
                    var m = NewWave(at, first.EdgeL, last.EdgeR, created);
                    Link(first.Prev, m, last.Next);
                    foreach (var w in run)
                    {
                        End(w, m.Node);
                    }
                    return true;
                }
                return false;
            }

            /// <summary>
            /// A vertex that has reached another vertex or the inside of an edge of its loop cuts the loop in two.
            /// </summary>
            private bool TrySplitEvent(List<Wave> loop, List<Wave> created)
            {
                // Only a reflex vertex (or one whose two lines are parallel) can cut into its loop.
                var cutters = loop.FindAll(w => lineD[w.EdgeL].Cross(lineD[w.EdgeR]) < 1e-5);
                foreach (var v in cutters)
                {
                    foreach (var u in loop)
                    {
                        if (u != v && u != v.Next && u != v.Prev && Near(u.Pos, v.Pos, v.Pos, eps) && Dist(u, v) <= eps)
                        {
                            // Vertex event: loop v .. u splits into (v.Next .. u.Prev) and (u.Next .. v.Prev).
                            Wave vp = v.Prev, vn = v.Next, up = u.Prev, un = u.Next;
                            var x1 = NewWave((v.Pos + u.Pos) * 0.5, u.EdgeL, v.EdgeR, created);
                            var x2 = NewWave(x1.Pos, v.EdgeL, u.EdgeR, created);
                            Link(up, x1, vn);
                            Link(vp, x2, un);
                            End(v, x1.Node);
                            End(u, x1.Node);
                            return true;
                        }
                    }
                }
                foreach (var v in cutters)
                {
                    foreach (var u in loop)
                    {
                        Wave un = u.Next;
                        if (u == v || un == v || !Near(v.Pos, u.Pos, un.Pos, eps) || Dist(u, v) <= eps || Dist(un, v) <= eps || SegmentDist(v.Pos, u.Pos, un.Pos) > eps)
                        {
                            continue;
                        }
                        SplitAt(v, u, created);
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// A vertex between two (nearly) opposite lines that do not meet where it is, is the tip of a strip that has
            /// shrunk to no width: its two wavefront edges lie on each other, and the shorter one folds onto the longer one.
            /// </summary>
            private bool TryFold(List<Wave> loop, List<Wave> created)
            {
                foreach (var v in loop)
                {
                    if (lineD[v.EdgeL].Dot(lineD[v.EdgeR]) < 0 && !(Meet(v, out P at) && (at - v.Pos).Length <= 10 * eps))
                    {
                        if (Dist(v.Prev, v) <= Dist(v, v.Next))
                        {
                            SplitAt(v.Prev, v, created);
                        }
                        else
                        {
                            SplitAt(v.Next, v.Prev, created);
                        }
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// Split event: v on the edge u - u.Next; the loop splits into (u.Next .. v.Prev) and (v.Next .. u).
            /// </summary>
            private void SplitAt(Wave v, Wave u, List<Wave> created)
            {
                Wave vp = v.Prev, vn = v.Next, un = u.Next;
                var x1 = NewWave(v.Pos, v.EdgeL, u.EdgeR, created);
                var x2 = NewWave(v.Pos, u.EdgeR, v.EdgeR, created);
                Link(vp, x1, un);
                Link(u, x2, vn);
                End(v, x1.Node);
            }

            /// <summary>
            /// A loop of one or two vertices, or one whose vertices all met, ends: its vertices run to where they are
            /// (or to their centre) and two of them are joined by a skeleton edge.
            /// </summary>
            private void CollapseLoop(List<Wave> loop, bool toCentre)
            {
                var sum = new P(0, 0);
                foreach (var w in loop)
                {
                    sum = sum + w.Pos;
                }
                Vertex centre = toCentre ? NodeAt(sum * (1.0 / loop.Count)) : null;
                var ends = new List<Vertex>();
                foreach (var w in loop)
                {
                    var node = centre ?? NodeAt(w.Pos);
                    End(w, node);
                    if (!ends.Contains(node))
                    {
                        ends.Add(node);
                    }
                }
                if (ends.Count == 2)
                {
                    result.skeleton.Add(Edge.Create(ends[0], ends[1], EdgeType.Skeleton));
                }
            }

            private Wave NewWave(P at, int edgeL, int edgeR, List<Wave> created)
            {
                var w = new Wave { Pos = at, EdgeL = edgeL, EdgeR = edgeR, Node = NodeAt(at) };
                alive.Add(w);
                created.Add(w);
                return w;
            }

            /// <summary>
            /// The wavefront vertex ends at the node: its path from where it started is a spoke or a skeleton edge.
            /// </summary>
            private void End(Wave w, Vertex node)
            {
                alive.Remove(w);
                if (w.Node != node)
                {
                    var edge = Edge.Create(w.Node, node, w.FromOutline ? EdgeType.Spoke : EdgeType.Skeleton);
                    (w.FromOutline ? result.spokes : result.skeleton).Add(edge);
                }
            }

            /// <summary>
            /// The skeleton node at this point for the current time (one node for all events meeting there).
            /// </summary>
            private Vertex NodeAt(P at)
            {
                foreach (var kv in nodesNow)
                {
                    if ((kv.Key - at).Length <= eps)
                    {
                        return kv.Value;
                    }
                }
                var node = new Vertex(new Vector2((float)at.X, (float)at.Y));
                nodesNow.Add(new KeyValuePair<P, Vertex>(at, node));
                return node;
            }

            private static void Link(Wave prev, Wave w, Wave next)
            {
                prev.Next = w;
                w.Prev = prev;
                w.Next = next;
                next.Prev = w;
            }

            /// <summary>
            /// Whether p lies within d of the box around a and b (a quick test before the exact one).
            /// </summary>
            private static bool Near(P p, P a, P b, double d)
            {
                return p.X >= Math.Min(a.X, b.X) - d && p.X <= Math.Max(a.X, b.X) + d && p.Y >= Math.Min(a.Y, b.Y) - d && p.Y <= Math.Max(a.Y, b.Y) + d;
            }

            private static double Dist(Wave a, Wave b)
            {
                return (a.Pos - b.Pos).Length;
            }

            private static double SegmentDist(P p, P a, P b)
            {
                P ab = b - a;
                double k = ab.Dot(ab) > 0 ? Math.Max(0, Math.Min(1, (p - a).Dot(ab) / ab.Dot(ab))) : 0;
                return (p - (a + ab * k)).Length;
            }

            private static List<Wave> LoopOf(Wave start)
            {
                var loop = new List<Wave>();
                var w = start;
                do
                {
                    loop.Add(w);
                    w = w.Next;
                }
                while (w != start);
                return loop;
            }

            private void NumberLoops()
            {
                foreach (var w in alive)
                {
                    w.Loop = -1;
                }
                int id = 0;
                foreach (var w in alive)
                {
                    if (w.Loop >= 0)
                    {
                        continue;
                    }
                    foreach (var x in LoopOf(w))
                    {
                        x.Loop = id;
                    }
                    id++;
                }
            }
        }
    }
}
