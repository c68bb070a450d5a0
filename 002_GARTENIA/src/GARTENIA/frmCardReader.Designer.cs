namespace GARTENIA
{
    partial class frmCardReader
    {
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.TBUserInfo = new System.Windows.Forms.TextBox();
            this.TBDebugInfo = new System.Windows.Forms.TextBox();
            this.PBWork = new System.Windows.Forms.ProgressBar();
            this.ButStartReader = new System.Windows.Forms.Button();
            this.ButInfoClear = new System.Windows.Forms.Button();
            this.ButTest = new System.Windows.Forms.Button();
            this.ButExit = new System.Windows.Forms.Button();
            this.PAFile = new System.Windows.Forms.Panel();
            this.label1 = new System.Windows.Forms.Label();
            this.RB_DLC = new System.Windows.Forms.RadioButton();
            this.RB_DDD = new System.Windows.Forms.RadioButton();
            this.RB_DlcDdd = new System.Windows.Forms.RadioButton();
            this.PACGen = new System.Windows.Forms.Panel();
            this.LCardGen = new System.Windows.Forms.Label();
            this.RBGen1 = new System.Windows.Forms.RadioButton();
            this.RBGen2 = new System.Windows.Forms.RadioButton();
            this.RBGen1_2 = new System.Windows.Forms.RadioButton();
            this.timRefMy = new System.Windows.Forms.Timer(this.components);
            this.timSigStep = new System.Windows.Forms.Timer(this.components);
            this.PAFile.SuspendLayout();
            this.PACGen.SuspendLayout();
            this.SuspendLayout();
            // 
            // TBUserInfo
            // 
            this.TBUserInfo.Location = new System.Drawing.Point(12, 12);
            this.TBUserInfo.Multiline = true;
            this.TBUserInfo.Name = "TBUserInfo";
            this.TBUserInfo.ReadOnly = true;
            this.TBUserInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.TBUserInfo.Size = new System.Drawing.Size(385, 180);
            this.TBUserInfo.TabIndex = 0;
            // 
            // TBDebugInfo
            // 
            this.TBDebugInfo.Location = new System.Drawing.Point(12, 12);
            this.TBDebugInfo.Multiline = true;
            this.TBDebugInfo.Name = "TBDebugInfo";
            this.TBDebugInfo.ReadOnly = true;
            this.TBDebugInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.TBDebugInfo.Size = new System.Drawing.Size(385, 180);
            this.TBDebugInfo.TabIndex = 1;
            this.TBDebugInfo.Visible = false;
            // 
            // PBWork
            // 
            this.PBWork.Location = new System.Drawing.Point(12, 198);
            this.PBWork.Name = "PBWork";
            this.PBWork.Size = new System.Drawing.Size(385, 20);
            this.PBWork.TabIndex = 2;
            // 
            // ButStartReader
            // 
            this.ButStartReader.Location = new System.Drawing.Point(12, 226);
            this.ButStartReader.Name = "ButStartReader";
            this.ButStartReader.Size = new System.Drawing.Size(100, 25);
            this.ButStartReader.TabIndex = 3;
            this.ButStartReader.Text = "Starte Reader";
            this.ButStartReader.Click += new System.EventHandler(this.ButStartReader_Click);
            // 
            // ButInfoClear
            // 
            this.ButInfoClear.Location = new System.Drawing.Point(118, 226);
            this.ButInfoClear.Name = "ButInfoClear";
            this.ButInfoClear.Size = new System.Drawing.Size(90, 25);
            this.ButInfoClear.TabIndex = 4;
            this.ButInfoClear.Text = "Info löschen";
            this.ButInfoClear.Click += new System.EventHandler(this.ButInfoClear_Click);
            // 
            // ButTest
            // 
            this.ButTest.Location = new System.Drawing.Point(214, 226);
            this.ButTest.Name = "ButTest";
            this.ButTest.Size = new System.Drawing.Size(80, 25);
            this.ButTest.TabIndex = 5;
            this.ButTest.Text = "Test";
            this.ButTest.Click += new System.EventHandler(this.ButTest_Click);
            // 
            // ButExit
            // 
            this.ButExit.Location = new System.Drawing.Point(300, 226);
            this.ButExit.Name = "ButExit";
            this.ButExit.Size = new System.Drawing.Size(97, 25);
            this.ButExit.TabIndex = 6;
            this.ButExit.Text = "Beenden";
            this.ButExit.Click += new System.EventHandler(this.ButExit_Click);
            // 
            // PAFile
            // 
            this.PAFile.Controls.Add(this.label1);
            this.PAFile.Controls.Add(this.RB_DLC);
            this.PAFile.Controls.Add(this.RB_DDD);
            this.PAFile.Controls.Add(this.RB_DlcDdd);
            this.PAFile.Location = new System.Drawing.Point(415, 12);
            this.PAFile.Name = "PAFile";
            this.PAFile.Size = new System.Drawing.Size(105, 95);
            this.PAFile.TabIndex = 7;
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(3, 3);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(99, 17);
            this.label1.Text = "Dateiformat";
            // 
            // RB_DLC
            // 
            this.RB_DLC.Location = new System.Drawing.Point(3, 22);
            this.RB_DLC.Name = "RB_DLC";
            this.RB_DLC.Size = new System.Drawing.Size(99, 22);
            this.RB_DLC.TabIndex = 0;
            this.RB_DLC.Text = "DLC";
            // 
            // RB_DDD
            // 
            this.RB_DDD.Location = new System.Drawing.Point(3, 46);
            this.RB_DDD.Name = "RB_DDD";
            this.RB_DDD.Size = new System.Drawing.Size(99, 22);
            this.RB_DDD.TabIndex = 1;
            this.RB_DDD.Text = "DDD";
            // 
            // RB_DlcDdd
            // 
            this.RB_DlcDdd.Checked = true;
            this.RB_DlcDdd.Location = new System.Drawing.Point(3, 70);
            this.RB_DlcDdd.Name = "RB_DlcDdd";
            this.RB_DlcDdd.Size = new System.Drawing.Size(99, 22);
            this.RB_DlcDdd.TabIndex = 2;
            this.RB_DlcDdd.TabStop = true;
            this.RB_DlcDdd.Text = "DLC + DDD";
            // 
            // PACGen
            // 
            this.PACGen.Controls.Add(this.LCardGen);
            this.PACGen.Controls.Add(this.RBGen1);
            this.PACGen.Controls.Add(this.RBGen2);
            this.PACGen.Controls.Add(this.RBGen1_2);
            this.PACGen.Location = new System.Drawing.Point(415, 113);
            this.PACGen.Name = "PACGen";
            this.PACGen.Size = new System.Drawing.Size(105, 95);
            this.PACGen.TabIndex = 8;
            // 
            // LCardGen
            // 
            this.LCardGen.Location = new System.Drawing.Point(3, 3);
            this.LCardGen.Name = "LCardGen";
            this.LCardGen.Size = new System.Drawing.Size(99, 17);
            this.LCardGen.Text = "Kartengeneration";
            // 
            // RBGen1
            // 
            this.RBGen1.Location = new System.Drawing.Point(3, 22);
            this.RBGen1.Name = "RBGen1";
            this.RBGen1.Size = new System.Drawing.Size(99, 22);
            this.RBGen1.TabIndex = 0;
            this.RBGen1.Text = "Gen 1";
            // 
            // RBGen2
            // 
            this.RBGen2.Location = new System.Drawing.Point(3, 46);
            this.RBGen2.Name = "RBGen2";
            this.RBGen2.Size = new System.Drawing.Size(99, 22);
            this.RBGen2.TabIndex = 1;
            this.RBGen2.Text = "Gen 2";
            // 
            // RBGen1_2
            // 
            this.RBGen1_2.Checked = true;
            this.RBGen1_2.Location = new System.Drawing.Point(3, 70);
            this.RBGen1_2.Name = "RBGen1_2";
            this.RBGen1_2.Size = new System.Drawing.Size(99, 22);
            this.RBGen1_2.TabIndex = 2;
            this.RBGen1_2.TabStop = true;
            this.RBGen1_2.Text = "Gen 1 + 2";
            // 
            // timRefMy
            // 
            this.timRefMy.Interval = 250;
            this.timRefMy.Tick += new System.EventHandler(this.timRefMy_Tick);
            // 
            // timSigStep
            // 
            this.timSigStep.Interval = 100;
            this.timSigStep.Tick += new System.EventHandler(this.timSigStep_Tick);
            // 
            // frmCardReader
            // 
            this.ClientSize = new System.Drawing.Size(525, 261);
            this.Controls.Add(this.TBUserInfo);
            this.Controls.Add(this.TBDebugInfo);
            this.Controls.Add(this.PBWork);
            this.Controls.Add(this.ButStartReader);
            this.Controls.Add(this.ButInfoClear);
            this.Controls.Add(this.ButTest);
            this.Controls.Add(this.ButExit);
            this.Controls.Add(this.PAFile);
            this.Controls.Add(this.PACGen);
            this.Name = "frmCardReader";
            this.Text = "GARTENIA-Kartenleser G2";
            this.Load += new System.EventHandler(this.frmCardReader_Load);
            this.Shown += new System.EventHandler(this.frmCardReader_Shown);
            this.Leave += new System.EventHandler(this.frmCardReader_Leave);
            this.PAFile.ResumeLayout(false);
            this.PACGen.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
