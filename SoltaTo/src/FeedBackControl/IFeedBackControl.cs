/*
 * Contract for a control that can be shown or hidden and raises Feedback events.
 */
using System;

namespace SoltaTo.FeedBackControl
{
    public interface IFeedBackControl
    {
        event EventHandler Feedback;

        void Show();
        void Hide();
    }
}
