/*
 * Progress dialog showing a bar, a step label and a percentage, refreshed synchronously on the
 * caller's thread.
 */
using System;
using System.Windows.Forms;

namespace SELBEVIO
{
    public partial class frmProceso : Form
    {
        public frmProceso()
        {
            InitializeComponent();
        }

        private void frmProceso_Load(object sender, EventArgs e)
        {

        }

        public void ActualizarProgreso(int iProgreso, string sProgreso)
        {
            if (iProgreso > progreso.Maximum)
            {
                iProgreso = progreso.Maximum;
            }
            // Incrementing by the difference lands the bar on iProgreso; e.g. with Maximum 100 and
            // Value 30, iProgreso 150 clamps to 100, d is 70, and the label shows 100%.
            int d = (iProgreso - progreso.Value);
            progreso.Increment(d);
            lbProgreso.Text = sProgreso;
            double n = Convert.ToDouble(iProgreso) / progreso.Maximum;
            lbPorcentaje.Text = String.Format("{0:P2}", n);
            progreso.Refresh();
            this.Refresh();
            System.Windows.Forms.Application.DoEvents();
        }
    }
}
