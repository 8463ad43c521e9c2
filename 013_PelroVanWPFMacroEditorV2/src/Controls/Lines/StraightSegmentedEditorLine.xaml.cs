/*
 * Draws an editor connection line from a start point through a list of draggable bend points to an
 * end point. After each change it rebuilds the WPF path, one collider per piece, the menu position
 * and an activity indicator. Each pair of consecutive points becomes one piece, built either as a
 * straight piece or by the shared SmartLineBuilder depending on UseSmartLines.
 * _CurrentLineProperties keeps those pieces so that collider tags, the center lookup and
 * nearest-point insertion can index them. Bend points are added from the context menu or by a
 * quick second click on a piece, removed by double click or a remove request, and dragged with
 * snapping to their neighbours' axes. Adding, removing, mode changes and finished drags raise the
 * full point list, start and end included, through RaisePropertiesUpdated, and
 * ApplySegmentationPoints accepts that same shape back.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Models;
using PelroVan.WPF.Helper;
using PelroVan.WPF.Models;
using PelroVan.WPF.MacroEditorV2.Events.Arguments;
using PelroVan.WPF.MacroEditorV2.Models;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines;
public partial class StraightSegmentedEditorLine : EditorLine, ISegmentedLine
{
	/// <summary>
	/// Shared by every instance; used as the collider background while ShowCollider is true, so the
	/// hit area of each piece becomes visible.
	/// </summary>
	private static readonly Brush _ActiveColliderBrush = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#a00012a2"));
	private static readonly Brush _InactiveColliderBrush = Brushes.Transparent;
	/// <summary>
	/// One builder shared by all lines; only BuildSmartLine is called on the instance, the other
	/// SmartLineBuilder helpers are static.
	/// </summary>
	private static readonly SmartLineBuilder _LineBuilder = new();

	public static readonly DependencyProperty ShowColliderProperty =
				DependencyProperty.Register(nameof(ShowCollider), typeof(bool), typeof(StraightSegmentedEditorLine), new PropertyMetadata(true, ShowColliderPropertyChanged));

	/// <summary>
	/// Changing this rebuilds every piece in the other style and sends an update to listeners.
	/// </summary>
	public static readonly DependencyProperty UseSmartLinesProperty =
				DependencyProperty.Register(nameof(UseSmartLines), typeof(bool), typeof(StraightSegmentedEditorLine), new PropertyMetadata(false, UseSmartLinesPropertyChanged));

	/// <summary>
	/// One entry per piece between consecutive points, refilled by CreatePathSegments. Entry i is
	/// the piece that ends at _Segments[i], or at _End for the last one, and collider i carries i
	/// as its Tag.
	/// </summary>
	private readonly List<SmartLineProperties> _CurrentLineProperties = [];
	/// <summary>
	/// These lists are exposed through the collection views below, so each change to them is
	/// followed by a Refresh of the matching view.
	/// </summary>
	private readonly List<Collider> _Collider = [];
	private readonly List<DisplayPoint> _Segments = [];
	private readonly List<SnappingPoint> _SnappingPoints = [];

	[ObservableProperty]
	private Brush _ColliderBackgroundBrush = _InactiveColliderBrush;

	[ObservableProperty]
	private double _SnappingDistance = 7.5;

	/// <summary>
	/// Scratch list refilled by EvaluateSnappingPoint on every drag step and cleared once the step
	/// is applied.
	/// </summary>
	private readonly List<(Point SnappedPoint, SnappingDirection SnappingDirection)> _PossibleSnappingPoints = [];

	private readonly bool _IsReadOnly;
	/// <summary>
	/// Measures the gap between left clicks on a piece; Path_MouseMove stops it, so a second click
	/// only counts if the mouse stayed still.
	/// </summary>
	private readonly Stopwatch _Timer = new();
	/// <summary>
	/// True from drag start to drag finish, so SetStatus does not hide the segment indicators
	/// mid-drag.
	/// </summary>
	private bool _SegmentIsBeingDragged;
	private Point _Start;
	private Point _End;
	/// <summary>
	/// Captured when the context menu opens, because AddSegment_Click runs later while the pointer
	/// is over the menu item.
	/// </summary>
	private Point _LastContextMenuMousePosition;

	[ObservableProperty]
	private Point _LineCenter;
	[ObservableProperty]
	private Point _LineMenuCenter;


	public ICollectionView ColliderView { get; }
	public ICollectionView SegmentsView { get; }
	public ICollectionView SnappingPointsView { get; }

	/// <summary>
	/// The segments are only the bend points, without start and end. Construction raises no
	/// property update because sendPropertyChange is left false.
	/// </summary>
	public StraightSegmentedEditorLine(Point startPoint, Point endPoint, List<Point>? segments = null, bool isReadonly = false)
	{
		InitializeComponent();

		_IsReadOnly = isReadonly;
		if (segments != null) _Segments.AddRange(segments.Select(x => new DisplayPoint(x, EditorSegmentIndicator.CenterOffsetFunction)));

		ColliderView = CollectionViewSource.GetDefaultView(_Collider);
		SegmentsView = CollectionViewSource.GetDefaultView(_Segments);
		SnappingPointsView = CollectionViewSource.GetDefaultView(_SnappingPoints);
		// Runs after the views are assigned, so the Refresh calls inside the rebuild reach real
		// views.
		UpdateLineCoordinates(startPoint, endPoint, false);
	}

	public Path Path => MainPath;

	#region Hit testing

	public override bool IsHitByPoint(Point hitTestPoint)
	{
		// True when any visual of this control lies under the point, including transparent
		// collider paths.
		return VisualTreeHelper.HitTest(this, hitTestPoint) != null;
	}

	/// <summary>
	/// Circle and rectangle queries never report a hit for this line.
	/// </summary>
	public override bool IsHitByCircle(CircleCollider collisionItem)
	{
		return false;
	}

	public override bool IsHitByRect(Rect collisionItem)
	{
		return false;
	}

	#endregion

	public override void SetStatus(EditorItemStatus status)
	{
		base.SetStatus(status);

		// making the segments visible only executed if a segment is not being moved
		// this helps to avoid flickering of the segments and keeps it visible while dragging
		if(!_SegmentIsBeingDragged) SetSegmentVisibility(false);
		// Segments were hidden just above unless dragging, so only Hovered and Selected show them
		// again.
		switch (status)
		{
			case EditorItemStatus.Idle:
			{
				LineStrokeColor = IdleStrokeBrush;
				SetLineMenuVisibility(false);
			}
				break;
			case EditorItemStatus.Hovered:
			{
				LineStrokeColor = HoverStrokeBrush;
				SetLineMenuVisibility(false);
				SetSegmentVisibility(true);
			}
				break;
			case EditorItemStatus.Selected:
			{
				LineStrokeColor = SelectedStrokeBrush;
				SetLineMenuVisibility(true);
				SetSegmentVisibility(true);
			}
				break;
			default:
			{
				// nothing to do here
			}
				break;
		}
	}

	public void SetLineMenuVisibility(bool isVisible)
	{
		if (isVisible)
		{
			// The position is recomputed before showing, because the path may have changed while
			// the menu was hidden.
			UpdateLineMenuPosition();
			IsMenuVisible = true;
		}
		else
		{
			IsMenuVisible = false;
		}
	}

	private void SetSegmentVisibility(bool isVisible)
	{
		foreach (DisplayPoint displayPoint in _Segments)
		{
			displayPoint.IsVisible = isVisible;
		}
	}

	private void UpdateLineMenuPosition()
	{
		// The menu sits 50 units right of and 50 units above the path center; LineMenuCenter and
		// the menu margin use the same offset.
		Point lineCenter = GetPathCenterPosition();

		const double xOffset = 50;
		const double yOffset = -50;

		Vector offset = new(xOffset, yOffset);
		Point overlayPosition = offset + lineCenter;
		LineMenuCenter = overlayPosition;
		SetPosition(LineMenu, lineCenter, xOffset, yOffset);
	}

	private void UpdateConnectionActivityIndicator()
	{
		_ = SetPositionToCenterOfLine(ConnectionActivityIndicator);
	}

	private Thickness SetPositionToCenterOfLine(FrameworkElement element, double xOffset = 0, double yOffset = 0)
	{
		Point lineCenter = GetPathCenterPosition();
		return SetPosition(element, lineCenter, xOffset, yOffset);
	}

	/// <summary>
	/// Centers the element on the position by its Width and Height, then adds the offsets. For
	/// example, position (200,100), size 40×20 and offsets (50,−50) give the margin (230,40).
	/// </summary>
	private Thickness SetPosition(FrameworkElement element, Point position, double xOffset = 0, double yOffset = 0)
	{
		double xCenter = position.X - (element.Width / 2);
		double yCenter = position.Y - (element.Height / 2);

		// An unset Width or Height is NaN in WPF; that coordinate then becomes 0 before the offset
		// is added, rather than keeping the position.
		xCenter = double.IsNaN(xCenter) ? 0 : xCenter;
		yCenter = double.IsNaN(yCenter) ? 0 : yCenter;

		xCenter += xOffset;
		yCenter += yOffset;

		Thickness newMargin = new(xCenter, yCenter, 0, 0);
		element.Margin = newMargin;
		return newMargin;
	}

	/// <summary>
	/// Finds the piece holding half of the total length, then the fraction within it. For lengths
	/// 30, 50 and 20, the total is 100 and the half is 50. The running sum first reaches 80 at the
	/// second piece, so 80−50=30 lies past the center, leaving 20 of 50 before it, and percent is
	/// 0.4.
	/// </summary>
	private Point GetPathCenterPosition()
	{
		IEnumerable<(SmartLineProperties, double)> allSmartLineLengths = GetSmartLineLengths();
		double totalLineLength = allSmartLineLengths.Sum(x => x.Item2);
		double centerTotalLength = totalLineLength / 2;

		double currentLength = 0;
		double totalSumOfCurrentLengths = 0;
		SmartLineProperties? currentProperty = null;
		foreach ((SmartLineProperties smartLineProperty, double smartLineLength) in allSmartLineLengths)
		{
			totalSumOfCurrentLengths += smartLineLength;
			if (totalSumOfCurrentLengths < centerTotalLength) continue;

			currentProperty = smartLineProperty;
			currentLength = smartLineLength;
			break;
		}

		// With no pieces the center is (0,0) and LineCenter is left unchanged.
		if (currentProperty == null) return default;
		double lengthOfSegmentPath = (totalSumOfCurrentLengths - centerTotalLength);
		double flippedLengthOfSegmentPath = currentLength - lengthOfSegmentPath;
		double percent = 0.5;
		// A zero-length piece would divide by zero, so its midpoint is used.
		if(!currentLength.IsZero()) percent = flippedLengthOfSegmentPath / currentLength;

		Point result = SmartLineBuilder.GetLinePosition(currentProperty, percent);
		// Also stores the result in LineCenter for bindings.
		return LineCenter = result;
	}

	private IEnumerable<(SmartLineProperties, double)> GetSmartLineLengths()
	{
		foreach (SmartLineProperties property in _CurrentLineProperties)
		{
			yield return (property, SmartLineBuilder.GetLineLength(property));
		}
	}
	public void UpdateLineCoordinates(Point startPoint, Point endPoint, bool sendPropertyChange = false)
	{
		SetStartPoint(startPoint);
		SetEndPoint(endPoint);
		UpdateAfterLineChange();
		// Moving the end points alone raises nothing unless the caller asks for it.
		if(sendPropertyChange) SendLinePropertyUpdate();
	}

	private void UpdateAfterLineChange()
	{
		// The rebuild must come first: the collider, the menu and the indicator steps all read the
		// _CurrentLineProperties it refills.
		UpdateSegmentedLine();
		UpdateAllNeighbours();
		UpdateCollider();
		UpdateLineMenuPosition();
		UpdateConnectionActivityIndicator();
	}

	private void SetStartPoint(Point point)
	{
		_Start = point;
	}

	private void SetEndPoint(Point point)
	{
		_End = point;
	}

	private void UpdateSegmentedLine()
	{
		IEnumerable<PathSegment> segments = CreatePathSegments();
		PathFigure pathFigure = new(_Start, segments, false);

		// The figure is open (isClosed false), so no piece joins the end back to the start.
		PathGeometry pathGeometry = new([pathFigure]);

		MainPath.Data = pathGeometry;
	}

	private void UpdateCollider()
	{
		_Collider.Clear();

		// Colliders are rebuilt from scratch, one per piece, with Tag holding the piece index that
		// click handlers use to look the piece up again.
		foreach ((SmartLineProperties smartLineProperty, int index) in _CurrentLineProperties.Select((x, i) => (x, i)))
		{
			Geometry pathGeometry = smartLineProperty.Geometry;
			PathCollider pathCollider = new(pathGeometry)
			{
				Tag = index
			};

			_Collider.Add(pathCollider);
		}

		// The null-conditional operator tolerates calls made before the constructor has assigned
		// the views.
		ColliderView?.Refresh();
	}

	private IEnumerable<PathSegment> CreatePathSegments()
	{
		_CurrentLineProperties.Clear();

		// The builders are lazy iterators; AddRange runs one of them to fill
		// _CurrentLineProperties.
		IEnumerable<SmartLineProperties> createdProperties = UseSmartLines ? CreateSmartPathSegments() : CreateStraightPathSegments();
		_CurrentLineProperties.AddRange(createdProperties);

		return createdProperties.Select(x => x.PathSegment);
	}

	private IEnumerable<SmartLineProperties> CreateSmartPathSegments()
	{
		Point lastPoint = _Start;

		foreach (Point currentPoint in GetSegmentPoints())
		{
			yield return _LineBuilder.BuildSmartLine(lastPoint, currentPoint);
			lastPoint = currentPoint;
		}
	}

	private IEnumerable<SmartLineProperties> CreateStraightPathSegments()
	{
		Point lastPoint = _Start;

		foreach (Point currentPoint in GetSegmentPoints())
		{
			yield return SmartLineBuilder.CreateStraightPathProperties(lastPoint, currentPoint);
			lastPoint = currentPoint;
		}
	}

	/// <summary>
	/// Start, then every bend point, then end: the full point list that is sent in updates.
	/// </summary>
	private IEnumerable<Point> GetAllPoints() => Enumerable.Empty<Point>().Append(_Start).Concat(GetSegmentPoints());

	/// <summary>
	/// Piece targets in order; pairing each with the previous point, which starts at _Start, yields
	/// all pieces.
	/// </summary>
	private IEnumerable<Point> GetSegmentPoints() => _Segments.Select(x => x.Point).Append(_End);

	private void ContextMenu_Opened(object sender, RoutedEventArgs e)
	{
		_LastContextMenuMousePosition = Mouse.GetPosition(this);
	}

	private void ContextMenu_Closed(object sender, RoutedEventArgs e)
	{
		_LastContextMenuMousePosition = default;
	}

	private void AddSegment_Click(object sender, RoutedEventArgs e)
	{
		// Read-only lines and menu items not hosted on a collider element are ignored.
		if (_IsReadOnly || sender is not MenuItem item) return;
		if (!TryFindColliderFromMenuItem(item, out Collider? collider) || collider == null) return;

		object? tagFromCollider = collider.Tag;

		if (tagFromCollider is not int index) return;

		// A stale tag from an earlier, longer piece list is ignored.
		if(!(index < _CurrentLineProperties.Count)) return;

		SmartLineProperties allSegmentPoints = _CurrentLineProperties[index];

		Trace.TraceInformation($"Found collider for segment with index: {index}");

		Point lastMousePosition = _LastContextMenuMousePosition;
		Point smartPoint = SmartLineBuilder.FindNearestPoint(allSegmentPoints, lastMousePosition);

		AddSegment(smartPoint, index);
	}

	private void AddSegment(Point point, int index)
	{
		if (_IsReadOnly) return;

		DisplayPoint endSegment = new(point, EditorSegmentIndicator.CenterOffsetFunction)
		{
			IsVisible = true
		};

		// Inserting at the piece index puts the point inside that piece. For example, with bend
		// points [A], piece 1 runs from A to End; inserting at 1 gives [A, N], so the pieces
		// become Start→A, A→N and N→End.
		_Segments.Insert(index, endSegment);
		SegmentsView?.Refresh();

		UpdateAfterLineChange();
		SendLinePropertyUpdate();
	}

	/// <summary>
	/// Gives each bend point its previous and next point, with _Start and _End at the edges. For
	/// [A, B], A gets [Start, B] and B gets [A, End]. The drag snapping reads these pairs.
	/// </summary>
	private void UpdateAllNeighbours()
	{
		Point lastPoint = _Start;
		int count = _Segments.Count;
		for (int i = 0; i < count; i++)
		{
			List<Point> points = [];
			DisplayPoint segment = _Segments[i];

			points.Add(lastPoint);

			if (i + 1 < count)
			{
				Point p = _Segments[i + 1].Point;
				points.Add(p);
			}
			else
			{
				points.Add(_End);
			}

			segment.UpdateNeighbours(points);

			lastPoint = segment.Point;
		}
	}

	/// <summary>
	/// Shifts only the stored bend points; it neither rebuilds the path nor raises an update.
	/// </summary>
	public void AddOffsetToSegmentPoints(double horizontalOffset, double verticalOffset)
	{
		foreach (DisplayPoint displayPoint in _Segments)
		{
			Point currentPoint = displayPoint.Point;
			Point newPoint = new(currentPoint.X + horizontalOffset, currentPoint.Y + verticalOffset);
			displayPoint.Point = newPoint;
		}
	}

	/// <summary>
	/// The menu item is expected to sit in a ContextMenu whose placement target is bound to a
	/// Collider.
	/// </summary>
	private static bool TryFindColliderFromMenuItem(MenuItem item, out Collider? collider)
	{
		collider = null;
		if (item.Parent is not ContextMenu contextMenu) return false;
		if (contextMenu.PlacementTarget is not FrameworkElement element) return false;
		if (element.DataContext is not Collider colliderFromDataContext) return false;

		collider = colliderFromDataContext;
		return true;

	}

	private void SegmentIndicator_RemoveRequest(object sender, EventArgs e)
	{
		if (sender is not EditorSegmentIndicator indicator) return;
		RemoveSegment(indicator);
	}

	private void RemoveSegment(EditorSegmentIndicator indicator)
	{
		if (_IsReadOnly) return;

		DisplayPoint? localSegment = indicator.LocalPoint;
		if (localSegment == null) return;

		// Removes the first matching entry. The rebuild and the update run even when nothing
		// matched.
		_Segments.Remove(localSegment);
		SegmentsView?.Refresh();
		UpdateAfterLineChange();
		SendLinePropertyUpdate();

	}

	private void RemoveAllSegments_Click(object sender, RoutedEventArgs e)
	{
		if (_IsReadOnly) return;

		// With no bend points left, the line becomes a single piece from start to end.
		_Segments.Clear();

		SegmentsView?.Refresh();
		UpdateAfterLineChange();
		SendLinePropertyUpdate();
	}

	private void SegmentIndicator_Movement(object sender, SegmentMovementEventArgs e)
	{
		if (_IsReadOnly || sender is not EditorSegmentIndicator segmentIndicator) return;

		DisplayPoint? displayPoint = segmentIndicator.LocalPoint;
		if (displayPoint == null) return;

		switch (e.MovementType)
		{
			case SegmentMovementType.Started:
			{
				// Snapping guides are built once per drag, from the neighbours that were current
				// when the drag started.
				DrawSnappingPointsAndLines(displayPoint);
				_SegmentIsBeingDragged = true;
				break;
			}
			case SegmentMovementType.Movement:
			{
				HandleSegmentMovement(displayPoint, e.MovementVector);
				break;
			}
			case SegmentMovementType.Finished:
			{
				HideSnappingPoints();
				// Listeners get one update per drag, at the end, not on every movement step.
				SendLinePropertyUpdate();
				_SegmentIsBeingDragged = false;
				break;
			}
			default:
			{
				// nothing to do
				break;
			}
		}
	}

	private void DrawSnappingPointsAndLines(DisplayPoint displayPoint)
	{
		// Min and Max need a non-empty list; UpdateAllNeighbours gives each bend point two
		// neighbours.
		List<Point> neighbours = displayPoint.NeighbourPoints;

		double minimumX = neighbours.Min(x => x.X);
		double maximumX = neighbours.Max(x => x.X);
		double minimumY = neighbours.Min(x => x.Y);
		double maximumY = neighbours.Max(x => x.Y);

		foreach (Point point in neighbours)
		{
			Debug.WriteLine($"Drawing additional snapping indicator for: {point}");

			const double tolerance = 25;

			// Each guide reaches 1.25 times past the neighbour spread, and never less than 25. For
			// neighbours (0,0) and (100,40), the guide at (0,0) gets 25 toward min X, 125 toward
			// max X, 25 toward min Y and 50 toward max Y.
			double additionalSnappingLengthMinX = Math.Max(tolerance, Math.Abs(point.X - minimumX) * 1.25);
			double additionalSnappingLengthMaxX = Math.Max(tolerance, Math.Abs(point.X - maximumX) * 1.25);
			double additionalSnappingLengthMinY = Math.Max(tolerance, Math.Abs(point.Y - minimumY) * 1.25);
			double additionalSnappingLengthMaxY = Math.Max(tolerance, Math.Abs(point.Y - maximumY) * 1.25);

			SnappingPoint snappingPoint = new(point,
																				additionalSnappingLengthMinX,
																				additionalSnappingLengthMinY,
																				additionalSnappingLengthMaxX,
																				additionalSnappingLengthMaxY);
			_SnappingPoints.Add(snappingPoint);
		}

		SnappingPointsView?.Refresh();
	}

	private void HideSnappingPoints()
	{
		_SnappingPoints.Clear();
		SnappingPointsView?.Refresh();
	}

	private void HandleSegmentMovement(DisplayPoint displayPoint, Vector movementVector)
	{
		Point currentPoint = displayPoint.Point;
		Point newPoint = currentPoint + movementVector;

		// Holding either Shift key moves the point freely, without snapping.
		bool useSnapping = !Keyboard.IsKeyDown(Key.LeftShift) && !Keyboard.IsKeyDown(Key.RightShift);

		if (useSnapping) newPoint = EvaluateSnappingPoint(newPoint);
		displayPoint.Point = newPoint;

		UpdateAfterLineChange();
		_PossibleSnappingPoints.Clear();
	}

	private Point EvaluateSnappingPoint(Point currentPoint)
	{
		_PossibleSnappingPoints.Clear();
		foreach (SnappingPoint snappingPoint in _SnappingPoints)
		{
			// Collects every guide within SnappingDistance of the moved point, together with the
			// axis it snaps on.
			if (!snappingPoint.CanSnap(currentPoint, out Point snappedPoint, out SnappingDirection snapDirection, SnappingDistance)) continue;

			_PossibleSnappingPoints.Add((snappedPoint, snapDirection));
		}

		return AggregateSnappingPoints(_PossibleSnappingPoints, currentPoint);
	}

	/// <summary>
	/// One candidate is taken whole. With several, X follows the nearest Vertical or Both candidate
	/// and Y the nearest Horizontal or Both candidate. For example, at origin (103,52) with
	/// Vertical X candidates 100 and 110 and a Horizontal Y candidate 50, the differences 3, −7 and
	/// 2 give (100,50).
	/// </summary>
	private Point AggregateSnappingPoints(List<(Point SnappedPoint, SnappingDirection SnappingDirection)> points, Point originPoint)
	{
		int pointsCount = points.Count;

		if(pointsCount == 0) return originPoint;
		if(pointsCount == 1) return points[0].SnappedPoint;

		var snappingPointsByDirection = _PossibleSnappingPoints.GroupBy(x => x.SnappingDirection);

		double originX = originPoint.X;
		double originY = originPoint.Y;

		// MaxValue ensures the first candidate always replaces the start value.
		double xOffset = double.MaxValue;
		double yOffset = double.MaxValue;

		bool xWasSet = false;
		bool yWasSet = false;

		foreach (var groupedItemsByDirection in snappingPointsByDirection)
		{
			switch (groupedItemsByDirection.Key)
			{
				// in this case, there are no possible snapping points.
				case SnappingDirection.None:
				default:
					break;

				// looking for values for X directions (vertical snapping)
				// This is done by comparing X values
				case SnappingDirection.Vertical:
				{
					foreach ((Point snapedPoint, _) in groupedItemsByDirection)
					{
						CheckXPointForShorterDistance(snapedPoint.X, ref xOffset, ref originX, ref xWasSet);
					}
				}
					break;

				// looking for values for Y directions (horizontal snapping)
				// this is done by comparing Y values
				case SnappingDirection.Horizontal:
				{
					foreach ((var snapedPoint, _) in groupedItemsByDirection)
					{
						CheckYPointForShorterDistance(snapedPoint.Y, ref yOffset, ref originY, ref yWasSet);
					}
				}
					break;

				// the snapped point wants to snap in both directions
				case SnappingDirection.Both:
				{
					foreach ((Point snapedPoint, _) in groupedItemsByDirection)
					{
						CheckXPointForShorterDistance(snapedPoint.X, ref xOffset, ref originX, ref xWasSet);
						CheckYPointForShorterDistance(snapedPoint.Y, ref yOffset, ref originY, ref yWasSet);
					}
				}
					break;
			}
		}

		double newX = originPoint.X;
		double newY = originPoint.Y;

		void CheckXPointForShorterDistance(double xValue, ref double orig, ref double originPointValue, ref bool didSetValue)
		{
			orig = CheckForShorterDistance(originPointValue, xValue, orig);
			didSetValue = true;
		}

		void CheckYPointForShorterDistance(double yValue, ref double orig, ref double originPointValue, ref bool didSetValue)
		{
			orig = CheckForShorterDistance(originPointValue, yValue, orig);
			didSetValue = true;
		}

		// Subtracting origin minus candidate lands exactly on the candidate; an axis with no
		// candidate keeps the origin.
		if (xWasSet) newX -= xOffset;
		if (yWasSet) newY -= yOffset;

		return new Point(newX, newY);
	}

	// returns the difference of the two points if it is shorter than the compared distance by absolute value.
	private static double CheckForShorterDistance(double point1, double point2, double compareDistance)
	{
		double newDistance = point1 - point2;
		return MinByAbsoluteValue(newDistance, compareDistance);
	}

	// returns the smallest value of the two input values by their absolute values.
	private static double MinByAbsoluteValue(double value1, double value2)
	{
		double absValue1 = Math.Abs(value1);
		double absValue2 = Math.Abs(value2);

		// On equal magnitudes the earlier value is kept, so the first candidate found wins ties.
		if (absValue1 < absValue2) return value1;
		return value2;
	}

	private void SmartLineModeChanged(object sender, bool e)
	{
		if (sender is not EditorLineMenu) return;
		// When the value actually changes, the dependency-property callback also rebuilds and
		// sends, so this work can run twice; the calls here also cover a value that stays the
		// same.
		UseSmartLines = e;
		UpdateAfterLineChange();
		SendLinePropertyUpdate();
	}

	private void SendLinePropertyUpdate()
	{
		IEnumerable<Point> allPoints = GetAllPoints();

		ExtendedEditorPathProperties propertyUpdate = new(allPoints)
		{
			UsesSmartLines = UseSmartLines
		};
		RaisePropertiesUpdated(propertyUpdate);
	}

	/// <summary>
	/// Expects the same shape that SendLinePropertyUpdate raises; start and end are dropped and
	/// stay unchanged. For example, [S, A, B, E] becomes the bend points [A, B]. No update is
	/// raised back.
	/// </summary>
	public void ApplySegmentationPoints(List<Point> segmentPoints)
	{
		if (segmentPoints.Count < 2) return; // segmented points always contain at least 2 points: the start and end
		List<Point> points = segmentPoints.Skip(1).SkipLast(1).ToList();
		_Segments.Clear();
		_Segments.AddRange(points.Select(x => new DisplayPoint(x, EditorSegmentIndicator.CenterOffsetFunction)));
		SegmentsView?.Refresh();
		UpdateAfterLineChange();
	}

	public bool ShowCollider
	{
		get => (bool)GetValue(ShowColliderProperty);
		set => SetValue(ShowColliderProperty, value);
	}

	private static void ShowColliderPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
	{
		if (!(d is StraightSegmentedEditorLine controller && e.NewValue is bool isVisible)) return;
		// The collider list is rebuilt so the colliders pick up the new background.
		controller.ColliderBackgroundBrush = isVisible ? _ActiveColliderBrush : _InactiveColliderBrush;
		controller.UpdateCollider();
	}

	public bool UseSmartLines
	{
		get => (bool)GetValue(UseSmartLinesProperty);
		set => SetValue(UseSmartLinesProperty, value);
	}

	private static void UseSmartLinesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
	{
		if (d is not StraightSegmentedEditorLine controller || e.NewValue is not bool) return;
		controller.UpdateAfterLineChange();
		controller.SendLinePropertyUpdate();
	}

	private void Path_MouseMove(object sender, MouseEventArgs e)
	{
		_Timer.Stop();
	}

	private void Path_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
	{
		if(_IsReadOnly) return;
		// A second left click within 300 ms, with no mouse move in between, counts as a double
		// click and inserts a bend point at the nearest spot on the clicked piece.
		if (_Timer.IsRunning && _Timer.ElapsedMilliseconds < 300)
		{
			if (sender is not Path path) return;
			if (path.DataContext is not Collider collider) return;

			object? tagFromCollider = collider.Tag;

			if (tagFromCollider is not int index) return;

			if (!(index < _CurrentLineProperties.Count)) return;

			SmartLineProperties smartLineProperties = _CurrentLineProperties[index];

			Trace.TraceInformation($"Found collider for segment with index: {index}");

			Point lastMousePosition = Mouse.GetPosition(this);
			Point smartPoint = SmartLineBuilder.FindNearestPoint(smartLineProperties, lastMousePosition);

			AddSegment(smartPoint, index);
			SetLineMenuVisibility(false);
			SetSegmentVisibility(true);

			// Restarting here lets a further quick click count against this one.
			_Timer.Restart();
			return;
		}

		_Timer.Restart();
	}

	private void EditorSegmentIndicator_MouseDoubleClick(object sender, MouseButtonEventArgs e)
	{
		if (sender is not EditorSegmentIndicator indicator) return;

		RemoveSegment(indicator);
	}

	private void ContextMenu_ContextMenuOpening(object sender, ContextMenuEventArgs e)
	{
		// Marking the event handled keeps the context menu from opening on read-only lines.
		if (_IsReadOnly) e.Handled = true;
	}
}
