/*
 * Tracks a play state and reports every assignment to it through one shared event.
 */
namespace mitaVia.evranor
{
    public class StreamingPlayBackState
    {
        public enum PlayState
        {
            Stopped,
            Playing,
            Buffering,
            Paused
        }

        private PlayState _state;
        public delegate void PlayStateChangedEventHandler(PlayState state);

        /// <summary>
        /// Static, so all instances share one handler list, and a handler is not told which
        /// instance changed.
        /// </summary>
        public static event PlayStateChangedEventHandler PlayStateChanged;

        public PlayState State
        {
            get
            {
                return _state;
            }

            set
            {
                _state = value;
                // Raised on every set, even when the value is unchanged, and skipped when there
                // are no subscribers.
                PlayStateChanged?.Invoke(value);
            }
        }
    }
}
