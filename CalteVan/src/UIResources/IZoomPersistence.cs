namespace CalteVan.UIResources
{
    /// <summary>
    /// Abstracts loading and saving the text-zoom value so that any control using
    /// <see cref="TextZoomBehavior"/> can delegate persistence without being coupled
    /// to the main package tree settings.
    /// </summary>
    public interface IZoomPersistence
    {
        /// <summary>Returns the persisted zoom, or <paramref name="defaultValue"/> when nothing is saved yet.</summary>
        double Load(double defaultValue);

        /// <summary>Persists the current zoom so it is restored on next open.</summary>
        void Save(double value);
    }
}
