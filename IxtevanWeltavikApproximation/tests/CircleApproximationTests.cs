using System;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Ixtevan.Weltavik.Approximation;
using Xunit;

public class CircleApproximationTests
{
    // Types the points and the command at the host's prompt, in a fresh drawing.
    private static string Run(string[] points, string command)
    {
        // Each point becomes a POINT command followed by its coordinates. The end of input stops
        // Host.Run, so the command can read only the one ALL line.
        Console.SetIn(new StringReader(string.Concat(points.Select(p => "POINT\n" + p + "\n")) + command + "\nALL\n"));
        var output = new StringWriter();
        Console.SetOut(output);
        // Open replaces the active document, so no circles carry over from an earlier case.
        Host.Open(typeof(CircleApproximation).Assembly);
        Host.Run();
        return output.ToString();
    }

    private static Circle[] Circles() => Application.DocumentManager.MdiActiveDocument.Database.Objects.OfType<Circle>().ToArray();

    [Theory]
    [InlineData("CAP1")]
    [InlineData("CAP2")]
    public void FitsTheCircleOfLeastSquares(string command)
    {
        // Symmetric about 2,3 at distances 5.1 and 4.9: the fit's radius is their root mean square.
        Run(new[] { "7.1,3", "-3.1,3", "2,7.9", "2,-1.9" }, command);
        Circle circle = Assert.Single(Circles());
        Assert.Equal(2, circle.Center.X, 6);
        Assert.Equal(3, circle.Center.Y, 6);
        // (5.1² + 5.1² + 4.9² + 4.9²) / 4 = (26.01 + 26.01 + 24.01 + 24.01) / 4 = 25.01.
        Assert.Equal(Math.Sqrt(25.01), circle.Radius, 6);
    }

    [Theory]
    [InlineData("CAP1")]
    [InlineData("CAP2")]
    public void FewerThanFourPointsDrawNothing(string command)
    {
        Assert.Contains("There must be more points", Run(new[] { "7,3", "2,8", "-3,3" }, command));
        Assert.Empty(Circles());
    }

    [Fact]
    public void Cap2OnCollinearPointsDrawsNothingAndSaysNothing()
    {
        string output = Run(new[] { "0,0", "1,1", "2,2", "3,3" }, "CAP2");
        Assert.Empty(Circles());
        Assert.DoesNotContain("There must be more points", output);
        Assert.DoesNotContain("Error", output);
    }
}
