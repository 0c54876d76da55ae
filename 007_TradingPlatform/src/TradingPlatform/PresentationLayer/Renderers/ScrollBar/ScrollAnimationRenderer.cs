/*
 * Fades a scroll bar in or out by stepping an alpha value on the application-wide animation timer.
 * AnimateScrollShow or AnimateScrollHide sets a target and a direction and subscribes to the tick.
 * Each tick moves CurrentScrollTransparency by 50 toward the target and calls the redraw delegate.
 * On reaching the target the value snaps to it, the target resets to its default, the state
 * returns to Static and the handler unsubscribes, so idle renderers cost no timer work.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.ScrollBar
{
    public class ScrollAnimationRenderer
    {
        private enum AnimationState
        {
            Show,
            Hide,
            Static
        }

        public const int TRANSPARENCY_FULLY_VISIBLE = 255;
        public const int TRANSPARENCY_FULLY_TRANSPARENT = 0;
        public const int TRANSPARENCY_50_PERCENT = 128;

        /// <summary>
        /// Alpha change per tick. Example for a full fade-in from 0 to 255: the values go 50, 100,
        /// 150, 200 and 250, then the sixth tick would reach 300, so it snaps to 255 and stops.
        /// </summary>
        private const int animationSpeed = 50;

        /// <summary>
        /// Starts at 0, the int default, so a new renderer reports fully transparent until a show
        /// runs.
        /// </summary>
        public int CurrentScrollTransparency { get; private set; }

        private AnimationState currentState;

        private int finalHideTransparency;
        private int finalShowTransparency;

        private readonly Action containerRedrawDelegate;

        public ScrollAnimationRenderer(Action redrawDelegate)
        {
            currentState = AnimationState.Static;

            finalHideTransparency = TRANSPARENCY_FULLY_TRANSPARENT;
            finalShowTransparency = TRANSPARENCY_FULLY_VISIBLE;

            containerRedrawDelegate = redrawDelegate;

            // The application-wide timer is subscribed only while a fade is running.
        }

        public void AnimateScrollHide(int value = TRANSPARENCY_FULLY_TRANSPARENT)
        {
            finalHideTransparency = value;
            currentState = AnimationState.Hide;
            // Removing before adding keeps exactly one subscription when calls repeat or come
            // during a fade, so a second call neither doubles the speed nor leaves a handler
            // behind; a hide during a show reverses direction from the current alpha.
            Application.Instance.AnimationTimerTick -= AnimationTimerElapsed;
            Application.Instance.AnimationTimerTick += AnimationTimerElapsed;
        }

        public void AnimateScrollShow(int value = TRANSPARENCY_FULLY_VISIBLE)
        {
            finalShowTransparency = value;
            currentState = AnimationState.Show;
            Application.Instance.AnimationTimerTick -= AnimationTimerElapsed;
            Application.Instance.AnimationTimerTick += AnimationTimerElapsed;
        }

        private void AnimationTimerElapsed()
        {
            if (currentState == AnimationState.Show)
            {
                // The strict comparison makes the last step snap to the target instead of
                // overshooting it, which also holds when the target is not a multiple of 50.
                if (CurrentScrollTransparency + animationSpeed < finalShowTransparency)
                {
                    CurrentScrollTransparency += animationSpeed;
                    containerRedrawDelegate();
                }
                else
                {
                    CurrentScrollTransparency = finalShowTransparency;
                    finalShowTransparency = TRANSPARENCY_FULLY_VISIBLE;
                    currentState = AnimationState.Static;
                    Application.Instance.AnimationTimerTick -= AnimationTimerElapsed;
                    containerRedrawDelegate();
                }
            }

            // This is a separate if, not an else, but a finished show has already set Static, so
            // at most one branch changes the value per tick.
            if (currentState == AnimationState.Hide)
            {
                if (CurrentScrollTransparency - animationSpeed > finalHideTransparency)
                {
                    CurrentScrollTransparency -= animationSpeed;
                    containerRedrawDelegate();
                }
                else
                {
                    CurrentScrollTransparency = finalHideTransparency;
                    finalHideTransparency = TRANSPARENCY_FULLY_TRANSPARENT;
                    currentState = AnimationState.Static;
                    Application.Instance.AnimationTimerTick -= AnimationTimerElapsed;
                    containerRedrawDelegate();
                }
            }
        }
    }
}
