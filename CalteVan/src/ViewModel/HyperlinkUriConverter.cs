using System;
using System.Globalization;
using System.Reflection;
using System.Windows.Data;
using System.Windows.Documents;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Converter to extract NavigateUri from Hyperlink control or its parent containers
    /// </summary>
    public class HyperlinkUriConverter : IValueConverter
    {
        /// <summary>
        /// Checks the value itself, then its Content, Inlines and Children properties by
        /// reflection, in that order, and returns the first Hyperlink's NavigateUri, or null if
        /// none matches.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
                return null;

            // If it's already a Hyperlink
            if (value is Hyperlink hyperlink)
                return hyperlink.NavigateUri;

            // If it's a ContentPresenter, TextBlock, or Paragraph,
            // search for the Hyperlink in its content
            var valueType = value.GetType();
            
            // Check if it has a Content property
            var contentProperty = valueType.GetProperty("Content");
            if (contentProperty != null)
            {
                var content = contentProperty.GetValue(value);
                // Only a direct Hyperlink as Content is found; a Hyperlink nested deeper inside
                // the content is not searched.
                if (content is Hyperlink)
                    return ((Hyperlink)content).NavigateUri;
            }

            // Check if it has an Inlines collection (TextBlock, Paragraph, etc.)
            var inlinesProperty = valueType.GetProperty("Inlines");
            if (inlinesProperty != null)
            {
                var inlines = inlinesProperty.GetValue(value);
                if (inlines != null)
                {
                    // Try to enumerate as IEnumerable
                    if (inlines is System.Collections.IEnumerable enumerable)
                    {
                        // Returns the first Hyperlink found in the top level of the collection;
                        // nested spans are not descended into.
                        foreach (var item in enumerable)
                        {
                            if (item is Hyperlink)
                                return ((Hyperlink)item).NavigateUri;
                        }
                    }
                    
                    // Try to access by index if there's at least one item
                    var inlinesType = inlines.GetType();
                    // The "Item" indexer is looked up with an int parameter so that a string or
                    // other indexer cannot match; only the first element is checked here.
                    var itemProperty = inlinesType.GetProperty("Item", new[] { typeof(int) });
                    if (itemProperty != null)
                    {
                        try
                        {
                            var countProperty = inlinesType.GetProperty("Count");
                            if (countProperty != null)
                            {
                                // The cast assumes Count is an int; any failure in this block,
                                // including a throwing getter, falls through to the Children
                                // check.
                                var count = (int)countProperty.GetValue(inlines);
                                if (count > 0)
                                {
                                    var firstItem = itemProperty.GetValue(inlines, new object[] { 0 });
                                    if (firstItem is Hyperlink)
                                        return ((Hyperlink)firstItem).NavigateUri;
                                }
                            }
                        }
                        catch
                        {
                            // If we can't access by index, try other methods
                        }
                    }
                }
            }

            // Check if it has a Children collection (Panel, StackPanel, etc.)
            var childrenProperty = valueType.GetProperty("Children");
            if (childrenProperty != null)
            {
                var children = childrenProperty.GetValue(value);
                if (children is System.Collections.IEnumerable enumerable)
                {
                    foreach (var child in enumerable)
                    {
                        if (child is Hyperlink)
                            return ((Hyperlink)child).NavigateUri;
                    }
                }
            }

            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // One-way only; binding back to the source throws.
            throw new NotSupportedException();
        }
    }
}
