using System;
using System.Linq;
using System.Windows.Controls;
using CalteVan.Behaviors;
using CalteVan.Wrapper;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Type-to-search in the product tree: the characters typed in quick succession form a
    /// prefix, and the first shown vendor or product whose name starts with it is selected.
    /// </summary>
    public static class ProductTreeTypeToSearch
    {
        /// <summary>A pause longer than this starts a new prefix.</summary>
        public static readonly TimeSpan PrefixTimeout = TimeSpan.FromSeconds(1);

        /// <summary>The prefix typed so far and the node it selected (null when none matched).</summary>
        public sealed class KeystrokeResult
        {
            public KeystrokeResult(string prefix, TreeViewItem match)
            {
                Prefix = prefix;
                Match = match;
            }

            public string Prefix { get; }

            public TreeViewItem Match { get; }
        }

        /// <summary>The prefix still in effect at nowUtc; empty after the timeout.</summary>
        public static string ResolveActivePrefix(string prefix, DateTime lastInputUtc, DateTime nowUtc) =>
            !string.IsNullOrEmpty(prefix) && nowUtc - lastInputUtc <= PrefixTimeout ? prefix : string.Empty;

        /// <summary>
        /// Printable characters search; a space only continues a prefix, as on its own it toggles
        /// the check box of the selected node.
        /// </summary>
        public static bool IsSearchText(string text, bool isContinuation) =>
            !string.IsNullOrEmpty(text) && !text.Any(char.IsControl) && (isContinuation || !string.IsNullOrWhiteSpace(text));

        /// <summary>Selects the first shown node whose name starts with the extended prefix.</summary>
        public static KeystrokeResult Search(TreeView tree, string previousPrefix, string text)
        {
            string prefix = (previousPrefix ?? string.Empty) + text;
            TreeViewItem match = TreeViewFocusRetentionBehavior.EnumerateRealizedContainers(tree)
                .FirstOrDefault(container => container.IsVisible
                    && (GetName(container.DataContext)?.StartsWith(prefix, StringComparison.CurrentCultureIgnoreCase) ?? false));
            TreeViewFocusRetentionBehavior.RestoreWithoutScrolling(match);
            match?.BringIntoView();
            return new KeystrokeResult(prefix, match);
        }

        private static string GetName(object item) => item switch
        {
            ProductWrapper product => product.Model?.Name,
            VendorWrapper vendor => vendor.Model?.Name,
            _ => item?.ToString()
        };
    }
}
