/*
 * Hosts a MovingLinePlotClass in a form, forwards painting to it, and repaints from a background
 * polling loop whenever the plot reports new data. A Plot menu lists names registered through
 * AddPossiblePlotName. Choosing one adds it as a signal line if needed and opens an editor for
 * that line, and New Equation adds a line computed from other signals. Mouse press, drag and
 * release show, move and hide the plot's highlighted vertical line. Resizing keeps the plot's
 * drawing area matched to the client area.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Graphing
{
    public class MovingLinePlotForm:Form
    {
        [DllImport("user32.dll")]
        static extern int SendMessage(IntPtr hWnd, int wMsg, bool wParam, int lParam);

        [DllImport("user32.dll")]
        private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wp, IntPtr lp);

        private const int WM_SETREDRAW = 11;

        private const int TVM_SETEXTENDEDSTYLE = 0x1100 + 44;

        private const int TVM_GETEXTENDEDSTYLE = 0x1100 + 45;

        private const int TVS_EX_DOUBLEBUFFER = 0x0004;

        /// <summary>
        /// Public so the owner can feed coordinates through Plot.AddCoordinate; this form only
        /// draws and edits it.
        /// </summary>
        public MovingLinePlotClass Plot = new MovingLinePlotClass();

        private MenuStrip menuStrip = new MenuStrip();
        private ToolStripMenuItem plotToolStripMenuItem = new ToolStripMenuItem();
        private ToolStripMenuItem newEquationToolStripMenuItem = new ToolStripMenuItem();

        public MovingLinePlotForm()
        {
            menuStrip.BackColor = SystemColors.ControlLight;
            plotToolStripMenuItem.Text = "Plot";

            newEquationToolStripMenuItem.Text = "New Equation";
            newEquationToolStripMenuItem.Click += new EventHandler(newEquationToolStripMenuItem_Click);
            
            menuStrip.Items.Add(plotToolStripMenuItem);
            menuStrip.Items.Add(newEquationToolStripMenuItem);
            this.Controls.Add(menuStrip);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;

            this.Size = new System.Drawing.Size(400, 400);
            this.ClientSize = new System.Drawing.Size(384, 362);
            this.MinimumSize = new System.Drawing.Size(400, 400);

            this.ResizeEnd += new EventHandler(movingLinePlotForm_ResizeEnd);
            // Maximizing or restoring the window raises no ResizeEnd.
            this.Resize += new EventHandler(movingLinePlotForm_Resize);

            this.MouseDown += new MouseEventHandler(MovingLinePlotForm_MouseDown);
            this.MouseMove += new MouseEventHandler(MovingLinePlotForm_MouseMove);
            this.MouseUp += new MouseEventHandler(MovingLinePlotForm_MouseUp);

            // Buffered painting avoids flicker from the frequent Refresh calls made by the polling
            // loop and mouse handlers.
            this.DoubleBuffered = true;

            SendMessage(this.Handle,
                TVM_SETEXTENDEDSTYLE,
                (IntPtr)TVS_EX_DOUBLEBUFFER,
                (IntPtr)TVS_EX_DOUBLEBUFFER);

            Plot.MaximumXRange = 60;

            Plot.OffsetX = 5;
            // The plot starts 5 pixels in from the left edge and 5 pixels below the menu strip;
            // resizePlot subtracts the same margins.
            Plot.OffsetY = 5 + menuStrip.Height;


            // Both delayed continuations run off the UI thread, which is why resizePlot and the
            // polling loop marshal their Refresh calls through Invoke.
            Task.Delay(10).ContinueWith(t => resizePlot());

            Task.Delay(50).ContinueWith(t => updateMovingLinePlot());
        }

        /// <summary>
        /// Polling loop: every 50 ms it repaints if the plot has unseen data, then schedules itself
        /// again. It stops once the form is disposed, or when an exception skips the rescheduling.
        /// </summary>
        private void updateMovingLinePlot()
        {
            
            try
            {
                if (!this.IsDisposed)
                {
                    if (Plot.UserInterfaceNeedsUpdate)
                    {
                        this.Invoke(new MethodInvoker(() =>
                            {
                                this.Refresh();
                            }));
                    }

                    Task.Delay(50).ContinueWith(t => updateMovingLinePlot());
                }
            }
            catch (Exception)
            {
            }
        }

        private void MovingLinePlotForm_MouseDown(object sender, MouseEventArgs e)
        {
            // Pressing shows the cursor line at the mouse x, moving drags it while it is shown,
            // and releasing hides it.
            Plot.HighlightedVerticalLineLocation = e.X;
            Plot.DrawHighlightedVerticalLine = true;
            this.Refresh();
        }

        private void MovingLinePlotForm_MouseMove(object sender, MouseEventArgs e)
        {
            if (Plot.DrawHighlightedVerticalLine)
            {
                Plot.HighlightedVerticalLineLocation = e.X;
                this.Refresh();
            }
        }

        private void MovingLinePlotForm_MouseUp(object sender, MouseEventArgs e)
        {
            Plot.DrawHighlightedVerticalLine = false;
            this.Refresh();
        }

        private void newEquationToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string equationName = Microsoft.VisualBasic.Interaction.InputBox("Enter a new Equation in the text box below. If you want to use a signal in the equation put # around the signal name:\n#Signal Name#", "New Equation", "Enter Equation Here");
            // An empty or blank result, as when the box is cancelled, adds nothing.
            if (!string.IsNullOrWhiteSpace(equationName))
            {
                // The equation text serves as both the menu entry and the line name, which is also
                // what AddCoordinate evaluates.
                AddPossiblePlotName(equationName);
                Plot.AddNewMovingLine(equationName, true, Color.Black);
            }
        }

        private void movingLinePlotForm_ResizeEnd(object sender, EventArgs e)
        {
            resizePlot();
        }

        private FormWindowState lastWindowState = FormWindowState.Normal;
        private void movingLinePlotForm_Resize(object sender, EventArgs e)
        {
            // Reacts only to a change of window state and ignores minimizing, so the plot is never
            // sized to a minimized client area.
            if (WindowState != lastWindowState && WindowState != FormWindowState.Minimized)
            {
                lastWindowState = WindowState;
                resizePlot();
            }
        }

        private void resizePlot()
        {
            // Leaves the 5-pixel margin on each side and room for the menu strip to match the
            // plot's offsets.
            Plot.DrawingHeight = this.ClientSize.Height - 10 - menuStrip.Height;
            Plot.DrawingWidth = this.ClientSize.Width - 10;
            this.Invoke(new MethodInvoker(() =>
                {
                    this.Refresh();
                }));
        }

        //Adds plot name to the plots dropdown list so that the user can select it in order to change the plots values
        private List<string> plotNames = new List<string>();
        /// <summary>
        /// Names already listed are ignored, so each name appears once in the Plot menu.
        /// </summary>
        public void AddPossiblePlotName(string name)
        {
            if (!plotNames.Contains(name))
            {
                plotNames.Add(name);
                ToolStripMenuItem dataPlot = new ToolStripMenuItem(name);
                dataPlot.Click += new EventHandler(newPlotItems_Click);
                plotToolStripMenuItem.DropDownItems.Add(dataPlot);
            }
        }

        private void newPlotItems_Click(object sender, EventArgs e)
        {
            bool isAlreadyInPlotter = false;
            for (int i = 0; i < Plot.GetNumberOfLines(); i++)
            {
                // The menu item's text is its name, which is compared with each line's name.
                if (sender.ToString() == Plot.GetLineName(i))
                {
                    isAlreadyInPlotter = true;
                    break;
                }
            }

            if (!isAlreadyInPlotter)
            {
                // A menu name that is not yet a line is added as a black signal line, so it begins
                // receiving values from AddCoordinate.
                Plot.AddNewMovingLine(sender.ToString(), false, Color.Black);

            }
            for (int i = 0; i < Plot.GetNumberOfLines(); i++)
            {
                if (sender.ToString() == Plot.GetLineName(i))
                {
                    // The editor is given the plot and the line's index.
                    EditMovingLinePopupForm editForm = new EditMovingLinePopupForm(Plot, i);
                    editForm.Show();
                    editForm.FormClosed += new FormClosedEventHandler(editForm_FormClosed);
                    break;
                }
            }
        }

        private void editForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            try
            {
                // Repaints so that edits made in the popup show immediately.
                this.Invoke(new MethodInvoker(() =>
                    {
                        this.Refresh();
                    }));
            }
            catch(Exception)
            { }
        }



        protected override void OnPaint(PaintEventArgs e)
        {
            // The base handler runs first, then the plot draws over the form.
            base.OnPaint(e);

            Plot.DrawGraph(this, e);
        }
    }
}
