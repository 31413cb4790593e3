using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace solviTra.ESignature
{
    /// <summary>
    /// İşlem sürerken kendi iş parçacığında gösterilen bilgi penceresi
    /// </summary>
    public class InfoBox
    {
        private readonly string mTitle;
        private Form mForm;
        private Label mLabel;
        private Thread mThread;
        private readonly ManualResetEvent mShown = new ManualResetEvent(false);

        public InfoBox(string pTitle)
        {
            mTitle = pTitle;
        }

        public void StartThread()
        {
            mThread = new Thread(Run);
            mThread.IsBackground = true;
            mThread.SetApartmentState(ApartmentState.STA);
            mThread.Start();
            mShown.WaitOne();
        }

        private void Run()
        {
            mForm = new Form();
            mForm.Text = mTitle;
            mForm.FormBorderStyle = FormBorderStyle.FixedDialog;
            mForm.ControlBox = false;
            mForm.StartPosition = FormStartPosition.CenterScreen;
            mForm.TopMost = true;
            mForm.ShowInTaskbar = false;
            mForm.ClientSize = new Size(300, 60);
            mLabel = new Label();
            mLabel.Dock = DockStyle.Fill;
            mLabel.TextAlign = ContentAlignment.MiddleCenter;
            mForm.Controls.Add(mLabel);
            mForm.Shown += (s, e) => mShown.Set();
            Application.Run(mForm);
        }

        public void ChangeText(string pText)
        {
            if (mForm != null && mForm.IsHandleCreated)
                mForm.Invoke((MethodInvoker)delegate { mLabel.Text = pText; });
        }

        /// <summary>
        /// Pencere hiç açılmadıysa ya da kapandıysa bir şey yapmaz.
        /// </summary>
        public void EndThread()
        {
            if (mThread == null)
                return;
            if (mForm != null && mForm.IsHandleCreated)
                mForm.Invoke((MethodInvoker)delegate { mForm.Close(); });
            mThread.Join();
            mThread = null;
        }
    }
}
