/*
 * Keeps a stack of open popups with their callbacks and, while the stack is not empty, an
 * application message filter that watches mouse button presses. A press outside the topmost
 * popup's screen bounds goes to InvokeCurrentCallback, and its result decides whether the message
 * is swallowed. The filter is added with the first popup and removed when the stack empties.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

// The other half of PopupHookManager: a click outside the top popup is handed to its callback. Mouse hooks
// do not exist here, so an application message filter sees the clicks instead.
internal static partial class PopupHookManager
{
    private static MouseFilter filter;

    public static void AddPopup(Control control, ChildWindowCallback callback)
    {
        popupStack.Push(new KeyValuePair<Control, ChildWindowCallback>(control, callback));
        // Only one filter is registered, however many popups are stacked.
        if (filter == null)
        {
            filter = new MouseFilter();
            Application.AddMessageFilter(filter);
        }
    }

    public static void RemovePopup(Control control)
    {
        // Every entry for the control is dropped and the others keep their order: popping into
        // kept reverses them and pushing back restores them. So C,B,A (top first) without B ends
        // as C,A.
        var kept = new Stack<KeyValuePair<Control, ChildWindowCallback>>();
        while (popupStack.Count > 0)
        {
            var entry = popupStack.Pop();
            if (entry.Key != control)
                kept.Push(entry);
        }
        while (kept.Count > 0)
            popupStack.Push(kept.Pop());

        if (popupStack.Count == 0 && filter != null)
        {
            Application.RemoveMessageFilter(filter);
            filter = null;
        }
    }

    private sealed class MouseFilter : IMessageFilter
    {
        public bool PreFilterMessage(ref Message m)
        {
            switch (m.Msg)
            {
                case WmNcLButtonDown or WmNcRButtonDown or WmNcMButtonDown or WmLButtonDown or WmRButtonDown or WmMButtonDown:
                    var control = CurrentPopup;
                    if (control is null || control.IsDisposed)
                        return false;
                    Point point = Control.MousePosition;
                    var bounds = new Rectangle(control.PointToScreen(Point.Empty), control.Size);
                    // The screen bounds come from the control's origin and size. A press inside
                    // them, or any other message, returns false so it is processed as usual.
                    return !bounds.Contains(point) && InvokeCurrentCallback(control, point, m.HWnd);
            }
            return false;
        }
    }
}
