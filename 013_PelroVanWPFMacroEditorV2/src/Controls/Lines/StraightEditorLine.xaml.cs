/*
 * Draws a connection as one straight WPF Line whose endpoints are written directly into MainLine's
 * coordinates. A point counts as a hit when it lies closer than 9 units to the segment. Circle and
 * rectangle hits go through an SLine built fresh from the current coordinates. SetStatus changes
 * the stroke brush and shows the line menu only in the Selected state, centered on a midpoint
 * computed on demand.
 */
using SiMon_Classes;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using PelroVan.WPF.Models;
using PelroVan.WPF.Static;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
	// Straight line control an implementation of a connection line
	public partial class StraightEditorLine : EditorLine
	{
		private const int _LineRadius = 3;
		/// <summary>
		/// Distance threshold in the line's own coordinate units, used by IsHitByPoint.
		/// </summary>
		private const int _LineHoverDistance = 9;

		public Line Line => MainLine;
		/// <summary>
		/// Rebuilt on every access, so it always reflects the current X1, Y1, X2 and Y2.
		/// </summary>
		public SLine SLine => GetSLine(Line);

		private static SLine GetSLine(Line line)
		{
			var start = new Point(line.X1, line.Y1);
			var end = new Point(line.X2, line.Y2);
			return new SLine(start, end);
		}
		public StraightEditorLine(Point startPoint, Point endPoint)
		{
			InitializeComponent();
			UpdateLineCoordinates(startPoint, endPoint);
		}
		public override bool IsHitByPoint(Point hitTestPoint)
		{
			var startPoint = new Point(MainLine.X1, MainLine.Y1);
			var endPoint = new Point(MainLine.X2, MainLine.Y2);
			// The comparison is strict, so a point exactly 9 units from the segment is not a hit.
			// The nearest-point output is discarded.
			return Distances.FindDistanceToSegment(hitTestPoint, startPoint, endPoint, out _) < _LineHoverDistance;
		}
		public override bool IsHitByCircle(CircleCollider collisionItem)
		{
			var line = SLine;
			return Collisions.LineCircle(line, collisionItem);
		}
		public override bool IsHitByRect(Rect collisionItem)
		{
			var line = SLine;
			return Collisions.LineRect(line, collisionItem);
		}

		public override void SetStatus(EditorItemStatus status)
		{
			base.SetStatus(status);
			switch (status)
			{
				case EditorItemStatus.Idle:
					LineStrokeColor = IdleStrokeBrush;
					SetLineMenuVisibility(false);
					break;
				case EditorItemStatus.Hovered:
					LineStrokeColor = HoverStrokeBrush;
					SetLineMenuVisibility(false);
					break;
				case EditorItemStatus.Selected:
					LineStrokeColor = SelectedStrokeBrush;
					SetLineMenuVisibility(true);
					break;
			}
		}

		public void SetLineMenuVisibility(bool isVisible)
		{
			if (isVisible)
			{
				SetPositionToCenterOfLine(Line, LineMenu);
				IsMenuVisible = true;
				return;
			}

			IsMenuVisible = false;
		}

		private static void SetPositionToCenterOfLine(Line line, FrameworkElement button)
		{
			Point midPoint = GetLineCenter(line);

			// Example: a midpoint of (5,2) with a 20x10 element gives a margin of (-5,-3), which
			// centers the element on the midpoint.
			double x = midPoint.X - button.Width / 2;
			double y = midPoint.Y - button.Height / 2;

			x = double.IsNaN(x) ? 0 : x;
			y = double.IsNaN(y) ? 0 : y;

			button.Margin = new Thickness(x, y, 0, 0);
		}

		private static Point GetLineCenter(Line line)
		{
			// Example: endpoints (0,0) and (10,4) give a center of (5,2).
			double midPointX = (line.X1 + line.X2) / 2;
			double midPointY = (line.Y1 + line.Y2) / 2;
			return new Point(midPointX, midPointY);
		}

		public void UpdateLineCoordinates(Point startPoint, Point endPoint)
		{
			SetStartPoint(startPoint);
			SetEndPoint(endPoint);
			// The indicator is moved after both endpoints are written so that it uses the new
			// midpoint. Unlike the menu, it is moved on every update.
			SetPositionToCenterOfLine(Line, ConnectionActivityIndicator);
		}

		private void SetStartPoint(Point point)
		{
			MainLine.X1 = point.X;
			MainLine.Y1 = point.Y;
		}

		private void SetEndPoint(Point point)
		{
			MainLine.X2 = point.X;
			MainLine.Y2 = point.Y;
		}
	}
}
