using System;
using System.Drawing;

/// <summary>
/// A general helper class containing general-purpose methods. 
/// </summary>
static class DrawingUtils
{
    /// <summary>
    /// Gets the offset that centers an element within its container.
    /// </summary>
    public static int GetCenteredOffset(int containerSize, int elementSize)
    {
        // Going through decimal keeps the half exact, and halves round away from zero. For
        // example, (10-5)/2 = 2.5 gives 3, and (5-10)/2 = -2.5 gives -3.
        return Convert.ToInt32(Math.Round(
            Convert.ToDecimal(containerSize - elementSize) / 2, MidpointRounding.AwayFromZero));
    }

    /// <summary>
    /// Limits a proposed size to the given minimum and maximum sizes, where a
    /// zero dimension means no limit.
    /// </summary>
    public static Size ApplySizeConstraints(Size proposedSize, Size minSize, Size maxSize)
    {
        // Check minimums
        if (minSize.Width != 0 && proposedSize.Width < minSize.Width)
            proposedSize.Width = minSize.Width;

        // Minimums are applied before maximums, so when the two conflict the maximum wins. For
        // example, a minimum width of 50 and a maximum of 40 yield 40.
        if (minSize.Height != 0 && proposedSize.Height < minSize.Height)
            proposedSize.Height = minSize.Height;

        // Check maximums
        if (maxSize.Width != 0 && proposedSize.Width > maxSize.Width)
            proposedSize.Width = maxSize.Width;

        if (maxSize.Height != 0 && proposedSize.Height > maxSize.Height)
            proposedSize.Height = maxSize.Height;

        // Size is a struct, so the caller's value is never modified. The adjusted copy is
        // returned.
        return proposedSize;
    }
}
