namespace Adaptv6_6local
{
    partial class Adapt
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.FromXML = new System.Windows.Forms.Button();
            this.PrevAlgo = new System.Windows.Forms.Button();
            this.NewAlgo = new System.Windows.Forms.Button();
            this.DebugBox = new System.Windows.Forms.ListBox();
            this.SuspendLayout();
            //
            // FromXML
            //
            this.FromXML.Location = new System.Drawing.Point(12, 12);
            this.FromXML.Name = "FromXML";
            this.FromXML.Size = new System.Drawing.Size(100, 30);
            this.FromXML.TabIndex = 0;
            this.FromXML.Text = "From XML File";
            this.FromXML.UseVisualStyleBackColor = true;
            this.FromXML.Click += new System.EventHandler(this.FromXML_Click);
            //
            // PrevAlgo
            //
            this.PrevAlgo.Location = new System.Drawing.Point(118, 12);
            this.PrevAlgo.Name = "PrevAlgo";
            this.PrevAlgo.Size = new System.Drawing.Size(100, 30);
            this.PrevAlgo.TabIndex = 1;
            this.PrevAlgo.Text = "Prev Algo";
            this.PrevAlgo.UseVisualStyleBackColor = true;
            this.PrevAlgo.Click += new System.EventHandler(this.PrevAlgo_Click);
            //
            // NewAlgo
            //
            this.NewAlgo.Location = new System.Drawing.Point(224, 12);
            this.NewAlgo.Name = "NewAlgo";
            this.NewAlgo.Size = new System.Drawing.Size(100, 30);
            this.NewAlgo.TabIndex = 2;
            this.NewAlgo.Text = "New Algo";
            this.NewAlgo.UseVisualStyleBackColor = true;
            this.NewAlgo.Click += new System.EventHandler(this.NewAlgo_Click);
            //
            // DebugBox
            //
            this.DebugBox.FormattingEnabled = true;
            this.DebugBox.HorizontalScrollbar = true;
            this.DebugBox.Location = new System.Drawing.Point(12, 54);
            this.DebugBox.Name = "DebugBox";
            this.DebugBox.Size = new System.Drawing.Size(510, 238);
            this.DebugBox.TabIndex = 3;
            //
            // Adapt
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(534, 304);
            this.Controls.Add(this.DebugBox);
            this.Controls.Add(this.NewAlgo);
            this.Controls.Add(this.PrevAlgo);
            this.Controls.Add(this.FromXML);
            this.Name = "Adapt";
            this.Text = "META II Adaptibility Metric v6.6";
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Button FromXML;
        private System.Windows.Forms.Button PrevAlgo;
        private System.Windows.Forms.Button NewAlgo;
        internal System.Windows.Forms.ListBox DebugBox;
    }
}
