/*
 * Public entry point that passes the parent form to FeedBackControlInternal.CreateInstance and
 * returns its result.
 */
using System.Windows.Forms;

namespace SoltaTo.FeedBackControl
{
	public class TitleBarContainer
	{
		public static IFeedBackControl CreateInstance(Form parentForm)
		{
			return FeedBackControlInternal.CreateInstance(parentForm);
		}
	}
}
