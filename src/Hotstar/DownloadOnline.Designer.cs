namespace VideoDownloader
{
    partial class DownloadOnline
    {
        private System.ComponentModel.IContainer components = null;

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
            this.btnCreateLiveStreamerUrl = new System.Windows.Forms.Button();
            this.lblFileName = new System.Windows.Forms.Label();
            this.tbFileName = new System.Windows.Forms.TextBox();
            this.btnClearAll = new System.Windows.Forms.Button();
            this.lblManifestUrl = new System.Windows.Forms.Label();
            this.tbManifestUrl = new System.Windows.Forms.TextBox();
            this.pnlDownloadProgress = new System.Windows.Forms.Panel();
            this.lblDownloadFilePart = new System.Windows.Forms.Label();
            this.lblDownloadFileProgress = new System.Windows.Forms.Label();
            this.pnlDownloadProgress.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnCreateLiveStreamerUrl
            // 
            this.btnCreateLiveStreamerUrl.Location = new System.Drawing.Point(689, 59);
            this.btnCreateLiveStreamerUrl.Name = "btnCreateLiveStreamerUrl";
            this.btnCreateLiveStreamerUrl.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.btnCreateLiveStreamerUrl.Size = new System.Drawing.Size(190, 49);
            this.btnCreateLiveStreamerUrl.TabIndex = 2;
            this.btnCreateLiveStreamerUrl.Text = "Create LiveStream Download File";
            this.btnCreateLiveStreamerUrl.UseVisualStyleBackColor = true;
            this.btnCreateLiveStreamerUrl.Click += new System.EventHandler(this.btnCreateLiveStreamerUrl_Click);
            // 
            // lblFileName
            // 
            this.lblFileName.AutoSize = true;
            this.lblFileName.Location = new System.Drawing.Point(66, 12);
            this.lblFileName.Name = "lblFileName";
            this.lblFileName.Size = new System.Drawing.Size(109, 17);
            this.lblFileName.TabIndex = 5;
            this.lblFileName.Text = "Enter File Name";
            // 
            // tbFileName
            // 
            this.tbFileName.Location = new System.Drawing.Point(248, 12);
            this.tbFileName.Multiline = true;
            this.tbFileName.Name = "tbFileName";
            this.tbFileName.Size = new System.Drawing.Size(323, 95);
            this.tbFileName.TabIndex = 6;
            // 
            // btnClearAll
            // 
            this.btnClearAll.Location = new System.Drawing.Point(689, 176);
            this.btnClearAll.Name = "btnClearAll";
            this.btnClearAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.btnClearAll.Size = new System.Drawing.Size(190, 49);
            this.btnClearAll.TabIndex = 8;
            this.btnClearAll.Text = "Clear";
            this.btnClearAll.UseVisualStyleBackColor = true;
            this.btnClearAll.Click += new System.EventHandler(this.btnClearAll_Click);
            // 
            // lblManifestUrl
            // 
            this.lblManifestUrl.AutoSize = true;
            this.lblManifestUrl.Location = new System.Drawing.Point(66, 162);
            this.lblManifestUrl.Name = "lblManifestUrl";
            this.lblManifestUrl.Size = new System.Drawing.Size(121, 17);
            this.lblManifestUrl.TabIndex = 9;
            this.lblManifestUrl.Text = "Enter Manifest Url";
            // 
            // tbManifestUrl
            // 
            this.tbManifestUrl.Location = new System.Drawing.Point(248, 130);
            this.tbManifestUrl.Multiline = true;
            this.tbManifestUrl.Name = "tbManifestUrl";
            this.tbManifestUrl.Size = new System.Drawing.Size(323, 95);
            this.tbManifestUrl.TabIndex = 10;
            // 
            // pnlDownloadProgress
            // 
            this.pnlDownloadProgress.Controls.Add(this.lblDownloadFilePart);
            this.pnlDownloadProgress.Controls.Add(this.lblDownloadFileProgress);
            this.pnlDownloadProgress.Location = new System.Drawing.Point(178, 301);
            this.pnlDownloadProgress.Name = "pnlDownloadProgress";
            this.pnlDownloadProgress.Size = new System.Drawing.Size(590, 75);
            this.pnlDownloadProgress.TabIndex = 11;
            // 
            // lblDownloadFilePart
            // 
            this.lblDownloadFilePart.AutoSize = true;
            this.lblDownloadFilePart.Location = new System.Drawing.Point(67, 27);
            this.lblDownloadFilePart.Name = "lblDownloadFilePart";
            this.lblDownloadFilePart.Size = new System.Drawing.Size(60, 17);
            this.lblDownloadFilePart.TabIndex = 12;
            this.lblDownloadFilePart.Text = "File Part";
            // 
            // lblDownloadFileProgress
            // 
            this.lblDownloadFileProgress.AutoSize = true;
            this.lblDownloadFileProgress.Location = new System.Drawing.Point(302, 27);
            this.lblDownloadFileProgress.Name = "lblDownloadFileProgress";
            this.lblDownloadFileProgress.Size = new System.Drawing.Size(91, 17);
            this.lblDownloadFileProgress.TabIndex = 13;
            this.lblDownloadFileProgress.Text = "File Progress";
            // 
            // DownloadOnline
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1042, 498);
            this.Controls.Add(this.pnlDownloadProgress);
            this.Controls.Add(this.tbManifestUrl);
            this.Controls.Add(this.lblManifestUrl);
            this.Controls.Add(this.btnClearAll);
            this.Controls.Add(this.tbFileName);
            this.Controls.Add(this.lblFileName);
            this.Controls.Add(this.btnCreateLiveStreamerUrl);
            this.Name = "DownloadOnline";
            this.Text = "DownloadOnline";
            this.pnlDownloadProgress.ResumeLayout(false);
            this.pnlDownloadProgress.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button btnCreateLiveStreamerUrl;
        private System.Windows.Forms.Label lblFileName;
        private System.Windows.Forms.TextBox tbFileName;
        private System.Windows.Forms.Button btnClearAll;
        private System.Windows.Forms.Label lblManifestUrl;
        private System.Windows.Forms.TextBox tbManifestUrl;
        private System.Windows.Forms.Panel pnlDownloadProgress;
        private System.Windows.Forms.Label lblDownloadFilePart;
        private System.Windows.Forms.Label lblDownloadFileProgress;
    }
}
