/*
 * Keeps a form's wait cursor on through nested waits and restores the default cursor only when the
 * last wait ends.
 */
using System;
using System.Windows.Forms;

namespace VALDEZO.GALLENEX.Scanning
{
    class WaitCounter : IDisposable
    {
        Form _form;

        internal WaitCounter(Form form)
        {
            _form = form;
        }

        private int _waitCount;

        /// <summary>
        /// Returns itself for use in a using block. With two nested waits the count is 2, and the
        /// first Dispose leaves it at 1 with the wait cursor still shown.
        /// </summary>
        public IDisposable BeginWait()
        {
            ++_waitCount;
            _form.Cursor = Cursors.WaitCursor;
            return this;
        }

        public void Dispose()
        {
            if (--_waitCount == 0)
            {
                _form.Cursor = Cursors.Default;
            }
        }
    }
}
