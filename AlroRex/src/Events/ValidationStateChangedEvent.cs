namespace AlroRex.Events
{
    public class ValidationStateChangedEvent
    {
        /// <summary>
        /// Each source reports its own state, and subscribers combine the states by Source.
        /// </summary>
        public ValidationStateChangedEvent(string source, bool hasErrors)
        {
            Source = source;
            HasErrors = hasErrors;
        }
        /// <summary>
        /// The source that reported the validation state change
        /// </summary>
        public string Source { get; }

        /// <summary>
        /// Whether there are validation errors (true = invalid form)
        /// </summary>
        public bool HasErrors { get; }
    }
}
