// Test helper: runs frmCardReader with the command line, as the program does behind its licence check.
using System.Windows.Forms;
using GARTENIA;

static class Program
{
    static void Main(string[] args)
    {
        frmCardReader oForm = new frmCardReader();
        oForm.sParamList = args;
        Application.Run(oForm);
    }
}
