/*
 * Shows a pop-up list of the cell models held by a CellModelsProvider row, drawn just below or
 * above that row, and lets the user hover, hide, clear or drag those models. Show stores the
 * provider, the owning renderer and the row rectangle, and subscribes Close to the provider's
 * state changes. Draw lays out the list and records the active area that the mouse handlers and
 * GetHoverModel test against, so hit tests follow the last drawn layout. A press recorded on mouse
 * down becomes a drag once the cursor moves more than 20 pixels. Moving the dragged model into the
 * renderer's rectangle hands it over through ProcessDrag.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using CustomScalper.Components;
using CustomScalper.Models;
using CustomScalper.Providers;
using CustomScalper.Settings;

namespace CustomScalper.Renderers
{
    internal class StringModelsPopup : ScalperComponent
    {
        private ScalperColumnRenderer _renderer;
        private Rectangle _drawingArea;
        private CellModelsProvider _dataProvider;
        private CellModel _hoverModel;
        /// <summary>
        /// The drawn list area, inset 2 pixels on each side. It is recomputed on every non-drag
        /// Draw and stays empty until the first one, so a click before that counts as outside.
        /// </summary>
        private Rectangle _calculatedActiveLinksArea;
        private SolidBrush _bgBrush;
        /// <summary>
        /// The point of the last mouse down, or Point.Empty when no press is active; a press
        /// exactly at (0,0) cannot be told apart from no press.
        /// </summary>
        private Point _mdPoint;
        /// <summary>
        /// While this is set, Draw shows only this model at the cursor and hover tracking is
        /// skipped.
        /// </summary>
        private CellModel _dragModel;
        private Point _currentPoint;

        public StringModelsPopup(ScalperGeneralSettings settings, Level2ModelBase dataModel)
            : base(settings, dataModel)
        {
            Visible = false;
        }

        public void Show(ScalperColumnRenderer renderer, CellModel rowOwner, Rectangle rowRect)
        {
            // Only CellModelsProvider rows open the popup; any other row returns early and leaves
            // visibility and earlier state as they were.
            this._dataProvider = rowOwner as CellModelsProvider;
            if (_dataProvider == null)
            {
                return;
            }
            this._renderer = renderer;
            _drawingArea = rowRect;

            // A change in the provider's state hides the popup through Close, which removes this
            // same handler.
            _dataProvider.OnStateChanged += Close;
            // reset variables
            _mdPoint = Point.Empty;
            _dragModel = null;
            Visible = true;
        }

        public void Close()
        {
            if (_dataProvider != null)
            {
                _dataProvider.OnStateChanged -= Close;
            }
            Visible = false;
            // The provider reference is kept after closing; Draw checks Visible first, so the old
            // provider is not drawn.
            this._renderer = null;
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);

            if (!Visible)
            {
                return;
            }

            if (_dataProvider == null)
            {
                return;
            }

            var font = _renderer?.ContentFont == null ? VisualSettings.MainTextFont : _renderer.ContentFont;

            var source = new DrawingOptions() { Mode = DrawingMode.Popup };


            //build a big rectangle with all text inside
            if (_dragModel != null)
            {
                // The dragged model is drawn 200 pixels wide and one row tall, with its top-left
                // corner at the cursor.
                var dragModelRect = new Rectangle(_currentPoint.X, _currentPoint.Y, 200, _drawingArea.Height);

                _dragModel.ContentFont = font;
                _dragModel.Draw(gr, dragModelRect, source);
                return;
            }

            var bigRectHeight = _dataProvider.Count * _drawingArea.Height;
            int bigRectVerticalPosition;
            // List height is one row height per model. For example, with row height 20 and 5
            // models the height is 100. With ValueRect.Bottom at 300 and this component's bottom
            // at 380, 400 is not below 380, so the list starts above the row at ValueRect.Top -
            // 102.
            if (_dataProvider.ValueRect.Bottom + bigRectHeight < Rectangle.Bottom)
            {
                bigRectVerticalPosition = _dataProvider.ValueRect.Bottom + 1;
            }
            else
            {
                bigRectVerticalPosition = _dataProvider.ValueRect.Top - bigRectHeight - 2;
            }

            var bigRect = new Rectangle(_drawingArea.Left, bigRectVerticalPosition, _drawingArea.Width, bigRectHeight);

            // _bgBrush is created in OnThemeChanged, which must have run before the first visible
            // Draw.
            gr.FillRectangle(_bgBrush, bigRect);

            _calculatedActiveLinksArea = new Rectangle(bigRect.X + 2, bigRect.Y, bigRect.Width - 4, bigRect.Height);

            // The provider draws its models in rows of the original row height inside the inset
            // area; this is the geometry GetHoverModel reverses.
            _dataProvider.Draw(gr, _calculatedActiveLinksArea, _drawingArea.Height, source, font);
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            _bgBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
        }

        public override bool ProcessMouseMove(ScalperMouseNativeEventArgs e)
        {
            if (!Visible)
            {
                return false;
            }

            _currentPoint = e.Location;
            // check if can initiate component move
            if (_dragModel == null && !_mdPoint.IsEmpty && GetDistance(_mdPoint, e.Location) > 20)
            {
                var model = GetHoverModel(_mdPoint);
                if (model != null && model.AllowDrag)
                {
                    _dragModel = model;
                    _dragModel.IsHover = false;
                }
            }

            // update component moved to another place
            if (_dragModel != null)
            {
                // if inside drawing area - update model then close
                if (_renderer.Rectangle.Contains(e.Location))
                {
                    _renderer.ProcessDrag(_dragModel);
                    this.Close();
                    return true;
                }
            }

            if (_dragModel == null)
            {
                var newModel = GetHoverModel(e.Location);

                // Hover switches only onto a different model; where there is no model, the
                // previous hover model stays active.
                if (newModel != null && _hoverModel != newModel)
                {
                    // remove hover state
                    if (_hoverModel != null)
                    {
                        _hoverModel.ProcessHover(Point.Empty);
                        _hoverModel.IsHover = false;
                    }

                    // assign new hover model
                    _hoverModel = newModel;
                    newModel.IsHover = true;
                }
            }


            _hoverModel?.ProcessHover(e.Location);

            // While visible, every move is reported as handled.
            return true;
        }

        public override bool ProcessMouseClick(ScalperMouseNativeEventArgs e)
        {
            if (!Visible)
            {
                return false;
            }

            // click outside the popup closes it
            if (!_calculatedActiveLinksArea.Contains(e.Location))
            {
                this.Close();
                return true;
            }

            var hoverModel = GetHoverModel(e.Location);
            if (hoverModel != null && hoverModel.IsHover)
            {
                // Right click hides and middle click clears and hides; both need the model under
                // the cursor to already be the hover model.
                if (e.Button == NativeMouseButtons.Right)
                {
                    // hide 
                    hoverModel.Hide();
                    return true;
                }
                if (e.Button == NativeMouseButtons.Middle)
                {
                    // clean and hide
                    hoverModel.ClearAndHide();
                    return true;
                }
                var locationWithinViewRect = e.Location;
                // Other buttons are consumed only when the model reports a link rectangle at the
                // cursor; otherwise false lets the click go on.
                var activeLinkArea = hoverModel.GetRectFromPoint(locationWithinViewRect, _calculatedActiveLinksArea.Width);

                if (activeLinkArea != null)
                {
                    return true;
                }
            }
            return false;
        }

        public override bool ProcessMouseDown(ScalperMouseNativeEventArgs e)
        {
            if (Visible)
            {
                // A press outside the list closes the popup but returns false, so the press still
                // reaches other handlers. The press point is recorded in every case, even while
                // hidden.
                if (!_calculatedActiveLinksArea.Contains(e.Location))
                {
                    this.Close();
                    return false;
                }
            }
            _mdPoint = e.Location;
            return false;
        }

        public override bool ProcessMouseUp(ScalperMouseNativeEventArgs e)
        {
            if (!Visible)
            {
                return false;
            }

            _mdPoint = Point.Empty;

            // Releasing during a drag that never reached the renderer ends the drag and closes the
            // popup.
            if (_dragModel != null)
            {
                _dragModel = null;
                this.Close();
            }

            return true;
        }

        public override bool ProcessMouseLeave(EventArgs e)
        {
            if (Visible)
            {
                this.Close();
                return true;
            }
            return false;
        }

        private CellModel GetHoverModel(Point loc)
        {
            // Picks a model by vertical row only; X is not checked. For example, with area top 100
            // and row height 20, y 145 gives 45 / 20 = 2, the third model. Integer division
            // truncates toward zero, so up to 19 pixels above the top still gives index 0.
            // _drawingArea.Height must not be zero.
            var locationWithinViewRect = new Point(loc.X - _calculatedActiveLinksArea.Left, loc.Y - _calculatedActiveLinksArea.Top);
            var modelIndex = locationWithinViewRect.Y / _drawingArea.Height;

            if (modelIndex < _dataProvider.Count && modelIndex >= 0)
            {
                return _dataProvider.Get(modelIndex);
            }

            return null;
        }

        private static int GetDistance(Point p0, Point p1)
        {
            int dx = p1.X - p0.X;
            int dy = p1.Y - p0.Y;

            // Euclidean distance truncated to int. For a 15 by 15 move, sqrt(450) ≈ 21.2 becomes
            // 21, which passes the 20-pixel drag threshold.
            return (int)Math.Sqrt(dx * dx + dy * dy);
        }
    }
}
