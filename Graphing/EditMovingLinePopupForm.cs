/*
 * Shows and edits one line of a MovingLinePlotClass. The constructor copies the line's maximum and
 * minimum Y values, the plot-wide maximum X range and the line colour into the controls, and
 * nothing is written back until OK. OK parses each text box, applies the values that parse, then
 * applies the chosen colour and closes. Cancel closes without writing. The Leave handlers restore
 * a field to the plot's current value when its text does not parse, so a bad entry is reset once
 * focus leaves it.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Graphing
{
    /// <summary>
    /// Popup form for editing the settings of one line of a moving line plot.
    /// </summary>
    	public class EditMovingLinePopupForm : System.Windows.Forms.Form 
    {
        /// <summary>
        /// Position of the edited line in the plot, passed to every per-line getter and setter. The
        /// X range is not per line and does not use it.
        /// </summary>
        private int index;
        /// <summary>
        /// Plot read by the constructor and the Leave handlers, and written only by okButton_Click.
        /// </summary>
        private MovingLinePlotClass plot;
		private Label minimumYValueLabel;
		private Label maximumYValueLabel;
		private Label maximumXRangeLabel;
		private Label label1;
		private TextBox maximumYValueTextBox;
		private TextBox minimumYValueTextBox;
		private TextBox maximumXRangeTextBox;
		private Button cancelButton;
		private Button okButton;
		private ComboBox lineColorComboBox;
		/// <summary>
		/// Required designer variable.
		/// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// InitializeComponent must run first because the code below fills controls it creates.
        /// </summary>
        public EditMovingLinePopupForm( MovingLinePlotClass plot , int index )
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            this.index = index;
            this.plot = plot;

            // When the index is out of range the form shows empty fields and an empty colour list,
            // and OK will then fail on the colour lookup.
            if (this.index < this.plot.GetNumberOfLines() )
            {
                Text = this.plot.GetLineName( this.index );

                // Values are shown with ToString and read back with double.TryParse, and both use
                // the current culture, so the shown text parses again.
                maximumXRangeTextBox.Text = this.plot.MaximumXRange.ToString();
                maximumYValueTextBox.Text = this.plot.GetMaximumYValue( this.index ).ToString();
                minimumYValueTextBox.Text = this.plot.GetMinimumYValue( this.index ).ToString();

                // Fills the colour list by reading every static property of Color through
                // reflection; instance properties throw on the dummy target and are skipped by the
                // empty catch.
                foreach( System.Reflection.PropertyInfo pInfo in typeof( Color ).GetProperties() )
                {
                    try
                    {
                        // GetValue ignores the target for static properties, so the int 0 only
                        // matters for instance properties, where it makes the call throw.
                        System.Nullable< Color > tColor = pInfo.GetValue( 0 ) as System.Nullable< Color >;
                        if( tColor.HasValue == true ) lineColorComboBox.Items.Add( tColor.Value.Name );
                    }
                    catch( Exception ex ) {}
                }
                // Selects the line's current colour by its name, so a colour with no matching
                // named property gives index -1 and throws here.
                lineColorComboBox.SelectedItem = lineColorComboBox.Items[ lineColorComboBox.Items.IndexOf( this.plot.GetLineColor( this.index ).Name ) ];
            }
        } // EditMovingLinePopupForm

        private void okButton_Click(object sender, System.EventArgs e)
        {
			double    tDouble  = 0.0;

            // Each field is applied only if it parses; unparsable text leaves that setting
            // unchanged. Values are narrowed from double to float.
            if( double.TryParse( maximumXRangeTextBox.Text , out tDouble ) )
                plot.MaximumXRange = (float)tDouble;

			if( double.TryParse( maximumYValueTextBox.Text , out tDouble ) )
                plot.SetMaximumYValue( index , (float)tDouble );

            if( double.TryParse( minimumYValueTextBox.Text , out tDouble ) )
                plot.SetMinimumYValue( index , (float)tDouble );


            // Looks the colour up again by its displayed name, so the list entries must stay exact
            // Color property names.
            System.Reflection.PropertyInfo pInfo = typeof( Color ).GetProperty( lineColorComboBox.Text );
            System.Nullable< Color > tColor = pInfo.GetValue( 0 ) as System.Nullable< Color >;
            // The as cast gives null for a property whose value is not a Color, and this check
            // skips that case.
            if( tColor.HasValue == true )
                plot.SetLineColor( index , (Color)tColor );

            // Close runs only after every setting is applied, so an exception above leaves the
            // form open with the earlier values already written to the plot.
            Close();
		} // okButton_Click

        private void cancelButton_Click(object sender, System.EventArgs e)
        {
            // Nothing is written to the plot here because edits stay in the controls until OK.
            Close();
        } // cancelButton_Click

        /// <summary>
        /// On leaving a field, text that does not parse is reset to the plot's current value.
        /// </summary>
        private void maximumYValueTextBox_Leave(object sender, System.EventArgs e)
        {
			// Only whether parsing succeeds matters here, so a valid entry stays exactly as typed.
			double    tDouble  = 0.0;

            if( double.TryParse( maximumYValueTextBox.Text , out tDouble ) == false )
                maximumYValueTextBox.Text = plot.GetMaximumYValue( index ).ToString();
        } // maximumYValueTextBox_Leave
    
        private void minimumYValueTextBox_Leave(object sender, System.EventArgs e)
        {
			double    tDouble  = 0.0;

            if( double.TryParse( minimumYValueTextBox.Text , out tDouble ) == false )
                minimumYValueTextBox.Text = plot.GetMinimumYValue( index ).ToString();
        } // minimumYValueTextBox_Leave

        private void maximumXRangeTextBox_Leave(object sender, System.EventArgs e)
        {
			double    tDouble  = 0.0;

            // Resets to the plot-wide range, the same value the constructor showed.
            if( double.TryParse( maximumXRangeTextBox.Text , out tDouble ) == false )
                maximumXRangeTextBox.Text = plot.MaximumXRange.ToString();
        } // maximumXRangeTextBox_Leave


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Designer components are disposed only on an explicit Dispose and not from the
            // finalizer, while the base form is disposed in both cases.
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
			this.minimumYValueLabel = new System.Windows.Forms.Label();
			this.maximumYValueLabel = new System.Windows.Forms.Label();
			this.maximumXRangeLabel = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.maximumYValueTextBox = new System.Windows.Forms.TextBox();
			this.minimumYValueTextBox = new System.Windows.Forms.TextBox();
			this.maximumXRangeTextBox = new System.Windows.Forms.TextBox();
			this.cancelButton = new System.Windows.Forms.Button();
			this.okButton = new System.Windows.Forms.Button();
			this.lineColorComboBox = new System.Windows.Forms.ComboBox();
			this.SuspendLayout();
			// 
			// minimumYValueLabel
			// 
			this.minimumYValueLabel.AutoSize = true;
			this.minimumYValueLabel.Location = new System.Drawing.Point(12, 50);
			this.minimumYValueLabel.Name = "minimumYValueLabel";
			this.minimumYValueLabel.Size = new System.Drawing.Size(91, 13);
			this.minimumYValueLabel.TabIndex = 1;
			this.minimumYValueLabel.Text = "Minimum Y Value:";
			// 
			// maximumYValueLabel
			// 
			this.maximumYValueLabel.AutoSize = true;
			this.maximumYValueLabel.Location = new System.Drawing.Point(12, 20);
			this.maximumYValueLabel.Name = "maximumYValueLabel";
			this.maximumYValueLabel.Size = new System.Drawing.Size(94, 13);
			this.maximumYValueLabel.TabIndex = 2;
			this.maximumYValueLabel.Text = "Maximum Y Value:";
			// 
			// maximumXRangeLabel
			// 
			this.maximumXRangeLabel.AutoSize = true;
			this.maximumXRangeLabel.Location = new System.Drawing.Point(12, 110);
			this.maximumXRangeLabel.Name = "maximumXRangeLabel";
			this.maximumXRangeLabel.Size = new System.Drawing.Size(99, 13);
			this.maximumXRangeLabel.TabIndex = 3;
			this.maximumXRangeLabel.Text = "Maximum X Range:";
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(12, 80);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(57, 13);
			this.label1.TabIndex = 4;
			this.label1.Text = "Line Color:";
			// 
			// maximumYValueTextBox
			// 
			this.maximumYValueTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.maximumYValueTextBox.Location = new System.Drawing.Point(122, 17);
			this.maximumYValueTextBox.Name = "maximumYValueTextBox";
			this.maximumYValueTextBox.Size = new System.Drawing.Size(100, 20);
			this.maximumYValueTextBox.TabIndex = 5;
			this.maximumYValueTextBox.Leave += new System.EventHandler(this.maximumYValueTextBox_Leave);
			// 
			// minimumYValueTextBox
			// 
			this.minimumYValueTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.minimumYValueTextBox.Location = new System.Drawing.Point(122, 47);
			this.minimumYValueTextBox.Name = "minimumYValueTextBox";
			this.minimumYValueTextBox.Size = new System.Drawing.Size(100, 20);
			this.minimumYValueTextBox.TabIndex = 6;
			this.minimumYValueTextBox.Leave += new System.EventHandler(this.minimumYValueTextBox_Leave);
			// 
			// maximumXRangeTextBox
			// 
			this.maximumXRangeTextBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.maximumXRangeTextBox.Location = new System.Drawing.Point(122, 107);
			this.maximumXRangeTextBox.Name = "maximumXRangeTextBox";
			this.maximumXRangeTextBox.Size = new System.Drawing.Size(100, 20);
			this.maximumXRangeTextBox.TabIndex = 8;
			this.maximumXRangeTextBox.Leave += new System.EventHandler(this.maximumXRangeTextBox_Leave);
			// 
			// cancelButton
			// 
			this.cancelButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.cancelButton.Location = new System.Drawing.Point(147, 136);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new System.Drawing.Size(75, 23);
			this.cancelButton.TabIndex = 9;
			this.cancelButton.Text = "Cancel";
			this.cancelButton.UseVisualStyleBackColor = true;
			this.cancelButton.Click += new System.EventHandler(this.cancelButton_Click);
			// 
			// okButton
			// 
			this.okButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.okButton.Location = new System.Drawing.Point(12, 136);
			this.okButton.Name = "okButton";
			this.okButton.Size = new System.Drawing.Size(75, 23);
			this.okButton.TabIndex = 10;
			this.okButton.Text = "Ok";
			this.okButton.UseVisualStyleBackColor = true;
			this.okButton.Click += new System.EventHandler(this.okButton_Click);
			// 
			// lineColorComboBox
			// 
			this.lineColorComboBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.lineColorComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.lineColorComboBox.FormattingEnabled = true;
			this.lineColorComboBox.Location = new System.Drawing.Point(122, 77);
			this.lineColorComboBox.Name = "lineColorComboBox";
			this.lineColorComboBox.Size = new System.Drawing.Size(100, 21);
			this.lineColorComboBox.TabIndex = 11;
			// 
			// EditMovingLinePopupForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(234, 171);
			this.Controls.Add(this.lineColorComboBox);
			this.Controls.Add(this.okButton);
			this.Controls.Add(this.cancelButton);
			this.Controls.Add(this.maximumXRangeTextBox);
			this.Controls.Add(this.minimumYValueTextBox);
			this.Controls.Add(this.maximumYValueTextBox);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.maximumXRangeLabel);
			this.Controls.Add(this.maximumYValueLabel);
			this.Controls.Add(this.minimumYValueLabel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "EditMovingLinePopupForm";
			this.ShowIcon = false;
			this.ResumeLayout(false);
			this.PerformLayout();
		}
        #endregion
    }
}
