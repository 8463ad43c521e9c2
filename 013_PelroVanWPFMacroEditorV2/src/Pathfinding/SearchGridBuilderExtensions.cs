/*
 * Converts between WPF element geometry in pixels and coarse grid cells. Positions are read from
 * an element's Margin (Left, Top) and sizes from ActualWidth and ActualHeight, floored to ints.
 * Every scaling step goes through Scale, where the factor is a bit-shift count, so the default 3
 * means cells of 8 pixels. Scaling down floors positions but rounds sizes up, so a positive size
 * never shrinks to zero cells. Scaling up multiplies back and then offsets the result to a chosen
 * pixel inside the block via CorrectUpScaling.
 */
using System;
using System.Windows;
using static PelroVan.WPF.MacroEditorV2.Pathfinding.SearchGridBuilderExtensions;

namespace PelroVan.WPF.MacroEditorV2.Pathfinding
{
    public static class SearchGridBuilderExtensions
    {
        /// <summary>
        /// Float-whole
        /// </summary>
        public static PositionAndDimension2D ToPositionAndDimension(this FrameworkElement frameworkElement)
        {
            // The origin comes from the Margin and the size is floored because roundUp is false,
            // so 10.9 by 20.5 pixels becomes 10 by 20.
            Coordinate2D origin = frameworkElement.ToCoordinate();
            Dimension2D dimension = frameworkElement.ToDimension(false);

            return new PositionAndDimension2D(origin, dimension);
        }

        /// <summary>
        /// Scale-down
        /// </summary>
        public static PositionAndDimension2D ToScaledDownVersion(this PositionAndDimension2D positionAndDimension, int scaleFactor = 3)
        {
            // Position floors and size rounds up: at factor 3, origin 13 becomes cell 1 and width
            // 10 becomes 2 cells (10 >> 3 is 1, and the remainder 2 adds one).
            Coordinate2D origin = positionAndDimension.Position.ToScaledDownCoordinate(scaleFactor);
            Dimension2D dimension = positionAndDimension.Dimension.ToScaledDownDimension(scaleFactor);

            return new PositionAndDimension2D(origin, dimension);
        }

        /// <summary>
        /// Int-scale
        /// </summary>
        public static Coordinate2D ToCoordinate(this FrameworkElement frameworkElement)
        {
            return frameworkElement.Margin.ToCoordinate();
        }

        /// <summary>
        /// Int-scale
        /// </summary>
        public static Coordinate2D ToCoordinate(this Thickness thickness)
        {
            // Floor differs from a plain int cast only for negative margins: -2.5 becomes -3, not
            // -2.
            return new Coordinate2D((int)Math.Floor(thickness.Left), (int)Math.Floor(thickness.Top));
        }

        /// <summary>
        /// Scale-down
        /// </summary>
        public static Coordinate2D ToScaledDownCoordinate(this FrameworkElement frameworkElement, int scaleFactor = 3)
        {
            return frameworkElement.Margin.ToScaledDownCoordinate(scaleFactor);
        }

        /// <summary>
        /// Scale-down
        /// </summary>
        public static Coordinate2D ToScaledDownCoordinate(this Thickness thickness, int scaleFactor = 3)
        {
            // With correctRemainder false this is plain floor division by 2^scaleFactor, so a
            // margin of 15.9 floors to 15 and lands in cell 1.
            return new Coordinate2D(thickness.Left.ScaleDown(scaleFactor, correctRemainder:false),
                                    thickness.Top.ScaleDown(scaleFactor, correctRemainder: false));
        }

        /// <summary>
        /// Scale-down
        /// </summary>
        public static Coordinate2D ToScaledDownCoordinate(this Coordinate2D position, int scaleFactor = 3)
        {
            return new Coordinate2D(position.X.ScaleDown(scaleFactor, correctRemainder:false),
                                    position.Y.ScaleDown(scaleFactor, correctRemainder: false));
        }

        /// <summary>
        /// Scale-up
        /// </summary>
        public static Coordinate2D ToScaledUpCoordinate(this FrameworkElement frameworkElement, int scaleFactor = 3)
        {
            // Only the factor is forwarded, so an element always maps to the Center pixel of its
            // cell.
            return frameworkElement.Margin.ToScaledUpCoordinate(scaleFactor);
        }

        /// <summary>
        /// Scale-up
        /// </summary>
        public static Coordinate2D ToScaledUpCoordinate(this Thickness thickness, int scaleFactor = 3, ScaleUpPosition position = ScaleUpPosition.Center)
        {
            // Each margin component is floored, shifted left, then offset per axis; at factor 3
            // with Center, Left 2 gives 16 + 3 = 19.
            return new Coordinate2D(thickness.Left.ScaleUp(scaleFactor, ScaleDimension.X, position), thickness.Top.ScaleUp(scaleFactor, ScaleDimension.Y,position));
        }
        
        /// <summary>
        /// Scale-up
        /// </summary>
        public static Coordinate2D ToScaledUpCoordinate(this Coordinate2D coordinate, int scaleFactor = 3, ScaleUpPosition position = ScaleUpPosition.Center)
        {
            return new Coordinate2D(coordinate.X.ScaleUp(scaleFactor, ScaleDimension.X, position), coordinate.Y.ScaleUp(scaleFactor, ScaleDimension.Y, position));
        }

        /// <summary>
        /// Int-scale
        /// </summary>
        public static Dimension2D ToDimension(this FrameworkElement frameworkElement, bool roundUp = false)
        {
            // roundUp picks Ceiling over Floor, so 10.2 gives 11 rather than 10.
            return roundUp ? new Dimension2D((int)Math.Ceiling(frameworkElement.ActualWidth),
                                               (int)Math.Ceiling(frameworkElement.ActualHeight))
                           : new Dimension2D((int)Math.Floor(frameworkElement.ActualWidth),
                                              (int)Math.Floor(frameworkElement.ActualHeight));
        }

        /// <summary>
        /// Loses some accuracy
        /// </summary>
        public static Dimension2D ToScaledDownDimension(this FrameworkElement frameworkElement, int scaleFactor = 3)
        {
            // The actual size is floored before rounding up, so a 0.5 pixel element floors to 0
            // and stays 0 cells.
            return new Dimension2D(frameworkElement.ActualWidth.ScaleDown(scaleFactor, correctRemainder:true),
                                   frameworkElement.ActualHeight.ScaleDown(scaleFactor, correctRemainder: true));
        }

        /// <summary>
        /// Loses some accuracy
        /// </summary>
        public static Dimension2D ToScaledDownDimension(this Dimension2D dimension, int scaleFactor = 3)
        {
            return new Dimension2D(dimension.X.ScaleDown(scaleFactor, correctRemainder: true),
                                   dimension.Y.ScaleDown(scaleFactor, correctRemainder: true));
        }
        
        /// <summary>
        /// correctRemainder true is passed here, but that flag only affects the Down branch of
        /// Scale.
        /// </summary>
        public static int ScaleUp(this double value, int factor, ScaleDimension dimension, ScaleUpPosition position = ScaleUpPosition.Center)
            => Scale(value, ScaleDirection.Up, factor, true).CorrectUpScaling(factor, dimension, position);

        public static int ScaleUp(this int value, int factor, ScaleDimension dimension, ScaleUpPosition position = ScaleUpPosition.Center)
            => Scale(value, ScaleDirection.Up, factor, true).CorrectUpScaling(factor, dimension, position);

        /// <summary>
        /// Without a position these overloads skip CorrectUpScaling and return the first pixel of
        /// the block, e.g. 2 at factor 3 gives 16.
        /// </summary>
        public static int ScaleUp(this double value, int factor)
            => Scale(value, ScaleDirection.Up, factor, true);

        public static int ScaleUp(this int value, int factor)
            => Scale(value, ScaleDirection.Up, factor, true);

        private static int CorrectUpScaling(this int value, int factor, ScaleDimension dimension, ScaleUpPosition position)
        {
            // maxValue is the pixel span of one cell, 2^factor (8 for factor 3); Center adds 3,
            // and the far-edge options add 7 to reach the last pixel of the block.
            int maxValue  = (int)Math.Pow(2, factor);

            // Each position moves only the axes it names: TopRight shifts X alone, BottomLeft Y
            // alone, BottomRight both and TopLeft neither; any other combination returns value
            // unchanged.
            return position switch
            {
                ScaleUpPosition.Center => value + maxValue / 2 - 1,
                ScaleUpPosition.TopLeft => value,
                ScaleUpPosition.TopRight => dimension switch{
                    ScaleDimension.X => value + maxValue - 1,
                    ScaleDimension.Y => value,
                    _ => value,
                },
                ScaleUpPosition.BottomRight => dimension switch{
                    ScaleDimension.X => value + maxValue - 1,
                    ScaleDimension.Y => value + maxValue - 1,
                    _ => value,
                },
                ScaleUpPosition.BottomLeft => dimension switch{
                    ScaleDimension.Y => value + maxValue - 1,
                    _ => value,
                },
                _ => value,
            };
        }

        public static int ScaleDown(this double value, int factor, bool correctRemainder = true)
            => Scale(value, ScaleDirection.Down, factor, correctRemainder);

        public static int ScaleDown(this int value, int factor, bool correctRemainder = true)
            => Scale(value, ScaleDirection.Down, factor, correctRemainder);

        /// <summary>
        /// The double is floored before shifting, so 7.9 is scaled as 7.
        /// </summary>
        public static int Scale(this double value, ScaleDirection direction, int factor, bool correctRemainder = true)
            => Scale((int)Math.Floor(value), direction, factor, correctRemainder);

        public static int Scale(this int value, ScaleDirection direction, int factor, bool correctRemainder = true)
        {
            // Zero returns early in both directions, so a zero size stays zero cells instead of
            // being raised to one by the rule below.
            if(value == 0)
                return 0;

            switch (direction)
            {
                case ScaleDirection.Up: return value << factor;
                case ScaleDirection.Down:
                    // A right shift divides by 2^factor, rounding toward negative infinity: 100 >>
                    // 3 is 12.
                    int scaledDown = value >> factor;
                    // A positive size smaller than one cell still takes one cell, so small sizes
                    // never vanish: 5 >> 3 gives 0, returned as 1.
                    if(scaledDown == 0 && correctRemainder) return 1;
                    // 1 << factor is the cell size, so leftover pixels add a partial cell: 100 % 8
                    // is 4, giving 13.
                    bool isRemainderPresent = value % (1 << factor) != 0;
                    if (isRemainderPresent && correctRemainder) scaledDown++;
                    return scaledDown;
            }

            return value;
        }

        /// <summary>
        /// Tells CorrectUpScaling which axis it is offsetting, since corner positions shift X and Y
        /// differently.
        /// </summary>
        public enum ScaleDimension
        { X, Y}

        public enum ScaleDirection
        { Up, Down }
        /// <summary>
        /// Selects which pixel of a scaled-up cell block a coordinate lands on.
        /// </summary>
        public enum ScaleUpPosition
        {
            Center,
            TopLeft,
            TopRight,
            BottomRight,
            BottomLeft
        }
    }
}
