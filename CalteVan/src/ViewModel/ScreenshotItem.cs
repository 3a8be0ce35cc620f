/*
 * Holds one carousel screenshot's GDI+ bitmap, WPF preview and name as properties set through
 * SetProperty, and Dispose frees the bitmap.
 */
using System.Drawing;
using System.Windows.Media.Imaging;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Represents a screenshot in the carousel with its bitmap and preview image
    /// </summary>
    public class ScreenshotItem : BindableBase
    {
        private Bitmap? _bitmap;
        private BitmapImage? _preview;
        private string? _name;

        public Bitmap? Bitmap
        {
            get => _bitmap;
            set => SetProperty(ref _bitmap, value);
        }

        public BitmapImage? Preview
        {
            get => _preview;
            set => SetProperty(ref _preview, value);
        }

        public string? Name
        {
            get => _name;
            set => SetProperty(ref _name, value);
        }

        public void Dispose()
        {
            _bitmap?.Dispose();
            // Clears the backing fields directly, bypassing the property setters and SetProperty.
            // Name is left unchanged.
            _bitmap = null;
            _preview = null;
        }
    }
}
