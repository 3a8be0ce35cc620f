/*
 * A TreeView that draws its own three-state check boxes as state images, with index 0 unchecked, 1
 * checked and 2 mixed, matching CheckedState. Checking a node pushes its state to all descendants
 * and recomputes its ancestors from their children. The SelfChange counter suppresses this cascade
 * while the control changes Checked itself. Nodes without a state image take their parent's state
 * when the control is created or a node is expanded, and UpdateNodesState rebuilds every image
 * bottom-up from the Checked values of the leaves.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;

namespace SoltaTo
{
	public class TristateTreeview : TreeView
	{
		/// <summary>
		/// Nesting counter; while it is above zero, OnAfterCheck does not cascade.
		/// </summary>
		private int _selfchange;
		private const int TVM_SETEXTENDEDSTYLE = 0x1114;
		private const int TVM_GETEXTENDEDSTYLE = 0x1115;
		private const int TVS_EX_DOUBLEBUFFER = 0x0004;

		[DllImport("user32.dll", EntryPoint = "SendMessage")]
		private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, IntPtr lp);


		public int SelfChange
		{
			get { return _selfchange; }
			private set { _selfchange = value; }
		}

		public void BeginSelfChange()
		{
			SelfChange++;
		}

		public void EndSelfChange()
		{
			// Never drops below zero, so an extra EndSelfChange is ignored.
			if (SelfChange > 0)
			{
				SelfChange--;
			}
		}

		public enum CheckedState
		{
			UnChecked,
			FullChecked,
			Mixed
		}

		/// <summary>
		/// Tallies of leaf states under a node, summed up the tree by UpdateNodesState.
		/// </summary>
		private struct NodeStateCount
		{
			public int UncheckedCount;
			public int FullCheckedCount;
			public int MixedCheckedCount;

			public void AddCounters(NodeStateCount count)
			{
				UncheckedCount += count.UncheckedCount;
				FullCheckedCount += count.FullCheckedCount;
				MixedCheckedCount += count.MixedCheckedCount;
			}
		}

		public TristateTreeview()
		{
			// The image order must match the CheckedState values, because StateImageIndex is
			// compared with them.
			StateImageList = new ImageList();
			StateImageList.Images.Add(GetCheckBoxImage(CheckBoxState.UncheckedNormal));
			StateImageList.Images.Add(GetCheckBoxImage(CheckBoxState.CheckedNormal));
			StateImageList.Images.Add(GetCheckBoxImage(CheckBoxState.MixedNormal));
		}

		private Bitmap GetCheckBoxImage(CheckBoxState state)
		{
			var bmp = new Bitmap(16, 16);

			using (var g = Graphics.FromImage(bmp))
			{
				// Drawn one pixel down inside the 16x16 bitmap.
				var p = new Point(0, 1);
				CheckBoxRenderer.DrawCheckBox(g, p, state);
			}

			return bmp;
		}

		[SecuritySafeCritical]
		protected override void OnHandleCreated(EventArgs e)
		{
			// Turns on the native tree view's double-buffering extended style.
			SendMessage(Handle, TVM_SETEXTENDEDSTYLE, (IntPtr)TVS_EX_DOUBLEBUFFER, (IntPtr)TVS_EX_DOUBLEBUFFER);
			base.OnHandleCreated(e);
		}

		protected override void OnCreateControl()
		{
			base.OnCreateControl();
			// Built-in check boxes are turned off so that the state images are shown instead.
			CheckBoxes = false;
			SelfChange++;
			// Gives every node still at StateImageIndex -1 the unchecked image; SelfChange is
			// raised so that these Checked changes do not cascade.
			UpdateChildNodes(Nodes, 0, false, true);
			SelfChange--;
		}

		protected override void OnAfterCheck(TreeViewEventArgs e)
		{
			if (SelfChange == 0)
			{
				SelfChange++;
				//store selected node.. 
				var selectedTemp = SelectedNode;
				// A direct check is always full or none; mixed arises only in ancestors.
				e.Node.StateImageIndex = e.Node.Checked ? 1 : 0;

				UpdateChildNodes(e.Node.Nodes, e.Node.StateImageIndex, e.Node.Checked, false);
				// Runs after the children are updated, so parents are counted from their new
				// states.
				UpdateParentNode(e.Node.Parent);

				//restore previously selected node, if there was one
				if (selectedTemp != null)
				{
					SelectedNode = selectedTemp;
				}

				SelfChange--;
			}

			base.OnAfterCheck(e);
		}

		protected override void OnAfterExpand(TreeViewEventArgs e)
		{
			base.OnAfterExpand(e);
			SelfChange++;
			// Children with no image yet take the parent's image and Checked value; a mixed,
			// checked parent gives them the mixed image with Checked true.
			UpdateChildNodes(e.Node.Nodes, e.Node.StateImageIndex, e.Node.Checked, true);
			SelfChange--;
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);

			//SPACE BAR Code
			//toggles the check state of the selected node
			if (e.KeyCode == Keys.Space && SelectedNode != null)
			{
				// Setting Checked raises OnAfterCheck, which performs the cascade.
				SelectedNode.Checked = !SelectedNode.Checked;
			}
		}

		protected override void OnNodeMouseClick(TreeNodeMouseClickEventArgs e)
		{
			base.OnNodeMouseClick(e);
			//Only process left mouse button clicks
			if (e.Button != MouseButtons.Left)
				return;

			var hit = HitTest(e.X, e.Y);
			// Only clicks on the check image toggle the node; clicks elsewhere just select it.
			if (hit != null && hit.Location == TreeViewHitTestLocations.StateImage)
			{
				e.Node.Checked = !e.Node.Checked;
			}
		}

		/// <summary>
		/// Depth-first; in uninitialised-only mode, an already-initialised node stops the descent,
		/// so its subtree is left as it is.
		/// </summary>
		private void UpdateChildNodes(TreeNodeCollection Nodes, int StateImageIndex, bool Checked, bool ChangeUninitialisedNodesOnly)
		{
			foreach (TreeNode node in Nodes)
			{
				if (!ChangeUninitialisedNodesOnly || (node.StateImageIndex == -1))
				{
					node.StateImageIndex = StateImageIndex;
					node.Checked = Checked;

					if (node.Nodes.Count > 0)
					{
						UpdateChildNodes(node.Nodes, StateImageIndex, Checked, ChangeUninitialisedNodesOnly);
					}
				}
			}
		}

		private void UpdateParentNode(TreeNode parentNode)
		{
			if (parentNode != null)
			{
				int prevState = parentNode.StateImageIndex;
				int UncheckedCount = 0;
				int FullCheckedCount = 0;
				int MixedCheckedCount = 0;

				foreach (TreeNode node in parentNode.Nodes)
				{
					switch (node.StateImageIndex)
					{
						case (int)CheckedState.UnChecked:
							UncheckedCount++;
							break;

						case (int)CheckedState.FullChecked:
							FullCheckedCount++;
							break;

						case (int)CheckedState.Mixed:
							MixedCheckedCount++;
							break;
					}
				}

				// A parent counts as checked when any child is checked or mixed.
				parentNode.Checked = (FullCheckedCount != 0) || (MixedCheckedCount != 0);

				// For example, children [checked, unchecked] give Mixed, [checked, checked] give
				// FullChecked and [unchecked] gives UnChecked; children at -1 count toward no
				// tally.
				if (MixedCheckedCount > 0)
				{
					parentNode.StateImageIndex = (int)CheckedState.Mixed;
				}
				else
				{
					if ((FullCheckedCount > 0) && (UncheckedCount == 0))
					{
						parentNode.StateImageIndex = (int)CheckedState.FullChecked;
					}
					else
					{
						if (FullCheckedCount > 0)
						{
							parentNode.StateImageIndex = (int)CheckedState.Mixed;
						}
						else
						{
							parentNode.StateImageIndex = (int)CheckedState.UnChecked;
						}
					}
				}

				// Climbs only while the state actually changes, so an unchanged parent ends the
				// walk.
				if ((prevState != parentNode.StateImageIndex) && parentNode.Parent != null)
				{
					UpdateParentNode(parentNode.Parent);
				}
			}
		}

		public void UpdateNodesState()
		{
			foreach (TreeNode node in Nodes)
			{
				var counts = UpdateNodesState(node);
				// Only top-level nodes get Checked recomputed, under SelfChange so that no cascade
				// overwrites their children; inner nodes only get a new image.
				SelfChange++;
				node.Checked = (counts.FullCheckedCount != 0) || (counts.MixedCheckedCount != 0);
				SelfChange--;
				SetNodeState(node, counts);
			}
		}

		private NodeStateCount UpdateNodesState(TreeNode topNode)
		{
			NodeStateCount stateCounts = new NodeStateCount();
			// Counts leaves only, so a mixed subtree shows up as both full and unchecked leaves
			// and MixedCheckedCount stays zero.
			if (topNode.Nodes.Count > 0)
			{
				foreach (TreeNode node in topNode.Nodes)
				{
					var counts = new NodeStateCount();
					counts = UpdateNodesState(node);
					stateCounts.AddCounters(counts);
					SetNodeState(node, counts);
				}
			}
			else
			{
				// A leaf's image comes straight from its Checked value.
				topNode.StateImageIndex = topNode.Checked ? (int)CheckedState.FullChecked : (int)CheckedState.UnChecked;
				if (topNode.Checked)
					stateCounts.FullCheckedCount++;
				else
					stateCounts.UncheckedCount++;
			}
			return stateCounts;
		}

		private void SetNodeState(TreeNode node, NodeStateCount counts)
		{
			if (node != null)
			{
				if (counts.MixedCheckedCount != 0)
				{
					node.StateImageIndex = (int)CheckedState.Mixed;
					return;
				}
				if ((counts.FullCheckedCount != 0) && (counts.UncheckedCount == 0))
				{
					node.StateImageIndex = (int)CheckedState.FullChecked;
					return;
				}
				// For example, 2 checked and 1 unchecked leaves give Mixed; 3 unchecked leaves
				// give UnChecked.
				if ((counts.FullCheckedCount != 0) && (counts.UncheckedCount != 0))
				{
					node.StateImageIndex = (int)CheckedState.Mixed;
					return;
				}
				node.StateImageIndex = (int)CheckedState.UnChecked;
			}
		}
	}
}
