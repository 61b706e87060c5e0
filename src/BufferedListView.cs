/*
 * A ListView that turns on double buffering as soon as it is constructed.
 */
using System.Windows.Forms;

namespace FastFind
{
    internal sealed class BufferedListView : ListView
    {
        public BufferedListView() { DoubleBuffered = true; }
    }
}
