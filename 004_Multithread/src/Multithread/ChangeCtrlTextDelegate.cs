/*
 * Signature Form1 uses to re-run its text setters on the window thread.
 */
using System.Windows.Forms;

namespace Multithread
{
	internal delegate void ChangeCtrlTextDelegate(Control ctrl, string text);
}
