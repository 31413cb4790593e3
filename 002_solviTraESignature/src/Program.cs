using System;
using System.Windows.Forms;

namespace solviTra.ESignature
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            Application.Run(args.Length > 0 ? new frmSignature(args) : new frmSignature());
        }
    }
}
