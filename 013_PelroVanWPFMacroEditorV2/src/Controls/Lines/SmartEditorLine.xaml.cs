/*
 * Draws a connection line whose path geometry comes from a SmartLineBuilder, and keeps a list of
 * colliders that matches that geometry. Each UpdateLineCoordinates call stores both endpoints,
 * rebuilds the path, replaces the colliders and refreshes the bound view, caches the built
 * properties, and then centers the activity indicator on the new path. SetStatus changes the
 * stroke brush and shows the line menu only in the Selected state, placing it at the cached path
 * center. A point hit uses WPF visual hit testing against the rendered control.
 */
#nullable disable
using SiMon_Classes;
using SiMon_Common.Models;
using PelroVan.WPF.Helper;
using PelroVan.WPF.Models;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Shapes;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
	// Smart line control an implementation of a connection line
	public partial class SmartEditorLine : EditorLine
	{
		/// <summary>
		/// Gets LineStrokeColor once, at construction, so this class does not pass later brush
		/// changes from SetStatus on to it.
		/// </summary>
		private readonly SmartLineBuilder _LineBuilder;
		/// <summary>
		/// Stays null until the first path build, and GetPathCenter returns (0,0) while it is null.
		/// </summary>
		private SmartLineProperties _PathProperties;

		public Path Path => MainPath;
		public ICollectionView ColliderView { get; }
		/// <summary>
		/// Backing list for ColliderView; it is cleared and refilled in place so the view keeps
		/// wrapping the same list.
		/// </summary>
		private readonly List<Collider> _Collider = [];
		private Point _Start;
		private Point _End;

		public SmartEditorLine(Point startPoint, Point endPoint)
		{
			InitializeComponent();

			_LineBuilder = new SmartLineBuilder { Stroke = LineStrokeColor };
			// The view must exist before UpdateLineCoordinates runs, because UpdateCollision
			// refreshes it.
			ColliderView = CollectionViewSource.GetDefaultView(_Collider);
			UpdateLineCoordinates(startPoint, endPoint);
		}


		public override bool IsHitByPoint(Point hitTestPoint)
		{
			// VisualTreeHelper.HitTest returns null when no visual of this control lies under the
			// point.
			HitTestResult result = VisualTreeHelper.HitTest(this, hitTestPoint);
			return result != null;
		}

		public override bool IsHitByCircle(CircleCollider collisionItem)
		{
			return false;
		}

		public override bool IsHitByRect(Rect collisionItem)
		{
			return false;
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
				// The menu is positioned only when it is shown, because UpdateLineCoordinates
				// moves only the activity indicator.
				SetPositionToCenterOfLine(LineMenu);
				IsMenuVisible = true;
				return;
			}

			IsMenuVisible = false;
		}

		private void SetPositionToCenterOfLine(FrameworkElement button)
		{
			Point midPoint = GetPathCenter();

			// Subtracting half the element size centers it on the midpoint. Width or Height is NaN
			// when not set explicitly, which makes the offset NaN, and the offset then falls back
			// to 0.
			double x = midPoint.X - button.Width / 2;
			double y = midPoint.Y - button.Height / 2;

			x = double.IsNaN(x) ? 0 : x;
			y = double.IsNaN(y) ? 0 : y;

			button.Margin = new Thickness(x, y, 0, 0);
		}

		private Point GetPathCenter()
		{
			var properties = _PathProperties;
			return properties == null ? default : SmartLineBuilder.GetLineCenter(properties);
		}

		public void UpdateLineCoordinates(Point startPoint, Point endPoint)
		{
			SetStartPoint(startPoint);
			SetEndPoint(endPoint);
			UpdatePathData();
			SetPositionToCenterOfLine(ConnectionActivityIndicator);
		}

		private void UpdatePathData()
		{
			// The properties are cached only after the geometry and colliders are updated, so the
			// centering call that follows in UpdateLineCoordinates reads the new path.
			SmartLineProperties properties = _LineBuilder.BuildSmartLine(_Start, _End);
			Path.Data = properties.Geometry;
			UpdateCollision(properties);
			_PathProperties = properties;
		}

		private void UpdateCollision(SmartLineProperties properties)
		{
			List<Collider> colliders = _LineBuilder.CreateCollider(properties);
			_Collider.Clear();
			_Collider.AddRange(colliders);
			ColliderView?.Refresh();
		}

		private void SetStartPoint(Point point) => _Start = point;
		private void SetEndPoint(Point point) => _End = point;
	}
}
