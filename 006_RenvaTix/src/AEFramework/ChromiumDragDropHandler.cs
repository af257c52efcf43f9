#nullable enable

using System.Collections.Generic;
using CefSharp;
using CefSharp.Enums;

namespace AEFramework
{
    /// <summary>
    /// Drag handler for the embedded Chromium browser that refuses every drag entering the browser.
    /// </summary>
    public class ChromiumDragDropHandler : IDragHandler
    {
        public bool OnDragEnter(IWebBrowser browserControl, IBrowser? browser, IDragData dragData, DragOperationsMask mask)
        {
            // By default, dragging is disabled
            dragData.Dispose();
            return true;
        }
        
        public void OnDraggableRegionsChanged(IWebBrowser? chromiumWebBrowser, IBrowser? browser, IFrame frame, IList<DraggableRegion> regions)
        {
            // Draggable regions are used for non-standard window shaped, for example with Chromium Embedded Framework.
            // This can be ingnored for the intended use here.
        }
    }
}
