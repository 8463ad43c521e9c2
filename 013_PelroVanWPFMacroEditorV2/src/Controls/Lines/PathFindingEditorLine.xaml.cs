/*
 * A line whose shape is a path geometry built by the caller and pushed in through its update
 * methods. Both update methods replace the path data and then reset NeedsToBeUpdated to false.
 * Algorithm holds a PathFindingAlgorithm value with change notification.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using PelroVan.WPF.MacroEditorV2.Pathfinding;
using PelroVan.WPF.Models;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace PelroVan.WPF.MacroEditorV2.Controls.Lines
{
    /// <summary>
    /// Interaktionslogik für PathFindingEditorLine.xaml
    /// </summary>
    public partial class PathFindingEditorLine : EditorLine
    {
        #region Parameters

        [ObservableProperty]
        private bool _NeedsToBeUpdated;

        [ObservableProperty]
        private PathFindingAlgorithm _Algorithm;

        #endregion

        #region Interface

        public Path Path
        {
            // Exposes the Path element declared in the XAML, so callers can read or style it
            // directly.
            get => MainPath;
        }

        #endregion

        #region Constructor

        public PathFindingEditorLine()
        {
            InitializeComponent();
        }

        #endregion

        #region Functions

        public void UpdateLineGeometry(PathGeometry geometry)
        {
            // Assigning Data swaps the whole geometry; the flag is cleared only after the new data
            // is in place.
            MainPath.Data = geometry;
            NeedsToBeUpdated = false;
        }

        public void UpdateLineCoordinates(Point startPoint, Point endPoint, PathGeometry geometry)
        {
            MainPath.Data = geometry;

            NeedsToBeUpdated = false;
        }

        #endregion

        #region CollisionItem

        public override bool IsHitByPoint(Point hitTestPoint)
        {
            return false;
        }

        public override bool IsHitByCircle(CircleCollider collisionItem)
        {
            return false;
        }

        public override bool IsHitByRect(Rect collisionItem)
        {
            return false;
        }

        #endregion
    }
}
