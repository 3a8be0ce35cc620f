using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace SoltaTo.DirectoryBrowser
{
    /// <summary>
    /// The settings program's folder picker: a tree of the machine's folders (one root per drive) that opens at
    /// InitialDirectory. With Multiselect the folders are ticked, otherwise the selected one is taken. OK gives
    /// SelectedFolder and SelectedFolders().
    /// </summary>
    public class DirectoryBrowserDialog : CommonDialog
    {
        private string[] _selectedFolders = new string[0];

        public string Title { get; set; } = string.Empty;

        public string InitialDirectory { get; set; } = string.Empty;

        public bool Multiselect { get; set; }

        public string SelectedFolder => _selectedFolders.FirstOrDefault() ?? string.Empty;

        public string[] SelectedFolders() => (string[])_selectedFolders.Clone();

        public override void Reset()
        {
            Title = string.Empty;
            InitialDirectory = string.Empty;
            Multiselect = false;
            _selectedFolders = new string[0];
        }

        protected override bool RunDialog(IntPtr hwndOwner)
        {
            using (var form = new Form { Text = Title, Width = 420, Height = 480, StartPosition = FormStartPosition.CenterParent, MinimizeBox = false, MaximizeBox = false })
            using (var tree = new TreeView { Dock = DockStyle.Fill, CheckBoxes = Multiselect, HideSelection = false })
            using (var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 })
            using (var cancel = new Button { Text = "&Cancel", DialogResult = DialogResult.Cancel })
            using (var ok = new Button { Text = "&OK", DialogResult = DialogResult.OK })
            {
                buttons.Controls.Add(cancel);
                buttons.Controls.Add(ok);
                form.Controls.Add(tree);
                form.Controls.Add(buttons);
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                string chosen = null;
                tree.BeforeExpand += (sender, e) => AddSubfolders(e.Node);
                tree.AfterSelect += (sender, e) => chosen = (string)e.Node?.Tag;
                foreach (DriveInfo drive in DriveInfo.GetDrives().Where(d => d.IsReady))
                {
                    tree.Nodes.Add(FolderNode(drive.RootDirectory.FullName));
                }

                form.Load += (sender, e) =>
                {
                    tree.SelectedNode = Reveal(tree, InitialDirectory);
                    chosen = (string)tree.SelectedNode?.Tag;
                };
                if (form.ShowDialog(new WindowWrapper(hwndOwner)) != DialogResult.OK)
                {
                    return false;
                }

                _selectedFolders = Multiselect
                    ? Checked(tree.Nodes).Select(n => (string)n.Tag).ToArray()
                    : chosen == null ? new string[0] : new[] { chosen };
                return _selectedFolders.Length > 0;
            }
        }

        /// <summary>A folder's node, with a placeholder child until it is expanded.</summary>
        private static TreeNode FolderNode(string path)
        {
            string name = Path.GetFileName(path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar));
            var node = new TreeNode(string.IsNullOrEmpty(name) ? path : name) { Tag = path };
            node.Nodes.Add(new TreeNode());
            return node;
        }

        private static void AddSubfolders(TreeNode node)
        {
            if (node.Nodes.Count != 1 || node.Nodes[0].Tag != null)
            {
                return;
            }

            node.Nodes.Clear();
            try
            {
                foreach (string folder in Directory.GetDirectories((string)node.Tag).OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
                {
                    node.Nodes.Add(FolderNode(folder));
                }
            }
            catch (Exception ex) when (ex is UnauthorizedAccessException || ex is IOException)
            {
                // A folder that can't be read shows no subfolders.
            }
        }

        /// <summary>Expands the tree down to the given folder and returns its node (the nearest one shown).</summary>
        private static TreeNode Reveal(TreeView tree, string folder)
        {
            if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
            {
                return null;
            }

            string full = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            TreeNode found = null;
            TreeNodeCollection level = tree.Nodes;
            while (level != null)
            {
                TreeNode next = level.Cast<TreeNode>().Where(n => n.Tag != null)
                    .FirstOrDefault(n => full.StartsWith(((string)n.Tag).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase));
                if (next == null)
                {
                    break;
                }

                found = next;
                AddSubfolders(next);
                next.Expand();
                level = next.Nodes;
            }

            return found;
        }

        private static IEnumerable<TreeNode> Checked(TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                if (node.Checked && node.Tag != null)
                {
                    yield return node;
                }

                foreach (TreeNode child in Checked(node.Nodes))
                {
                    yield return child;
                }
            }
        }
    }
}
