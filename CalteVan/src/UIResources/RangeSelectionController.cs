namespace CalteVan.UIResources
{
    /// <summary>
    /// The rows a Shift-extended keyboard selection covers: from the anchor row to the focused row.
    /// </summary>
    public sealed class RangeSelectionController
    {
        private int _anchor = -1;

        /// <summary>Starts a new range at the given row.</summary>
        public void Reset(int anchor)
        {
            _anchor = anchor;
        }

        /// <summary>Moves the range's far end to the focused row; without an anchor it starts there.</summary>
        public RangeResult Move(int index)
        {
            if (_anchor < 0)
                _anchor = index;

            return new RangeResult(_anchor, index);
        }
    }

    /// <summary>A range of rows, Start being the anchor; a single row when both ends meet.</summary>
    public readonly struct RangeResult
    {
        public RangeResult(int start, int end)
        {
            Start = start;
            End = end;
        }

        public int Start { get; }

        public int End { get; }

        public bool IsSingle => Start == End;
    }
}
