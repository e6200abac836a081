namespace Teldatra.CadLib
{
    /// <summary>
    /// A measured distance drawn by the editor's measure tool: a line from P1 to P2, stored as a
    /// line record.
    /// </summary>
    public class WSMeasureLine : WSLine
    {
        public WSMeasureLine(WSPoint P1, WSPoint P2) : base(WSPoint.Zero)
        {
            Color = ColorType.Frame;
            Points.Add(P1);
            Points.Add(P2);
            Position = P1;
        }
    }
}
