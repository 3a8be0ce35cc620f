using System.Collections.Generic;
using System.Windows.Forms;
using SoltaTo;

namespace AlroRex.Helpers;

public class TreeviewHelper
{
    public const string AllRallaTixProductsNodeText = "All Products (Right-Click for Customization Options)";
    public const string AllCustomProductNodeText = "All Custom Products";
    public const string NoCustomProductNodeText = "All Custom Products (No custom products found)";
    public const string DisconnectedCustomProductNodeText = "All Custom Products (No cloud connection)";

    #region Traversing
    /// <summary>
    /// Iterates through the child nodes of a given parent to checks if any are checked.
    /// Utilizes recursion, subsequently iterating through their corresponding nodes.
    /// </summary>
    public static bool HasCheckedChildNodes(TreeNode node)
    {
        // A null or leaf node gives false. The node's own Checked state is ignored and only
        // descendants count.
        if (node is null || node.Nodes.Count == 0) return false;
        foreach (TreeNode CN in node.Nodes)
        {
            if (CN.Checked || HasCheckedChildNodes(CN))
            {
                return true;
            }
        }
        return false;
    }
    #endregion
    #region TreeLookup

    /// <summary>
    /// Retrieves the "Custom Products" node in the treeview, or null if not found.
    /// </summary>
    public static TreeNode GetCustomProductsNode(TristateTreeview trv)
    {
        foreach (TreeNode n in trv.Nodes)
        {
            // StartsWith also matches the "No custom products found" and "No cloud connection"
            // variants, because all three share this prefix. Only top-level nodes are searched.
            if (n.Text.StartsWith(AllCustomProductNodeText)) return n;
        }
        return null;
    }
    /// <summary>
    /// Retrieves the "All Products (Right-Click for Customization Options)" node in the treeview, or null if not found.
    /// </summary>
    public static TreeNode GetRallaTixProductsNode(TristateTreeview trv)
    {
        foreach (TreeNode n in trv.Nodes)
        {
            // Requires the exact text, so changing the constant or the node text breaks the
            // lookup. Only top-level nodes are searched.
            if (n.Text == AllRallaTixProductsNodeText) return n;
        }
        return null;
    }

    /// <summary>
    /// Retrieves the "All Products (Right-Click for Customization Options)" node in the treeview, or null if not found.
    /// </summary>
    public static TreeNode GetRallaTixProductsNode(List<TreeNode> trv)
    {
        // The same exact-text match, applied to a plain list of nodes.
        foreach (TreeNode n in trv)
        {
            if (n.Text == AllRallaTixProductsNodeText) return n;
        }
        return null;
    }
    #endregion
}
