namespace SELBEVIO
{
    partial class frmProceso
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmProceso));
            this.progreso = new System.Windows.Forms.ProgressBar();
            this.lbProgreso = new System.Windows.Forms.Label();
            this.lbPorcentaje = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // progreso
            // 
            this.progreso.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.progreso.Location = new System.Drawing.Point(12, 27);
            this.progreso.Name = "progreso";
            this.progreso.Size = new System.Drawing.Size(557, 36);
            this.progreso.TabIndex = 0;
            // 
            // lbProgreso
            // 
            this.lbProgreso.AutoSize = true;
            this.lbProgreso.Location = new System.Drawing.Point(12, 9);
            this.lbProgreso.Name = "lbProgreso";
            this.lbProgreso.Size = new System.Drawing.Size(49, 13);
            this.lbProgreso.TabIndex = 1;
            this.lbProgreso.Text = "Progreso";
            // 
            // lbPorcentaje
            // 
            this.lbPorcentaje.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lbPorcentaje.Location = new System.Drawing.Point(508, 9);
            this.lbPorcentaje.Name = "lbPorcentaje";
            this.lbPorcentaje.Size = new System.Drawing.Size(61, 13);
            this.lbPorcentaje.TabIndex = 2;
            this.lbPorcentaje.Text = "%";
            this.lbPorcentaje.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // frmProceso
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(581, 72);
            this.ControlBox = false;
            this.Controls.Add(this.lbPorcentaje);
            this.Controls.Add(this.lbProgreso);
            this.Controls.Add(this.progreso);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "frmProceso";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Generación de Comprobante Fiscal Digital a través de Internet";
            this.Load += new System.EventHandler(this.frmProceso_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.ProgressBar progreso;
        private System.Windows.Forms.Label lbProgreso;
        private System.Windows.Forms.Label lbPorcentaje;
    }
}
