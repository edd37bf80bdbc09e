/*
 * Keeps a sliding window of samples for several named lines that share one x axis, and paints them
 * into a rectangle of a form with scaled grids, labels, an optional highlighted cursor line and a
 * legend. AddNewMovingLine registers a line. AddCoordinate appends one sample for a named line and
 * carries every other line forward, so all y lists stay as long as the x list. DrawGraph, called
 * from a Paint handler, reads that state. Lines flagged as equations get no samples of their own;
 * each new sample recomputes them from the latest values of the non-equation lines. Each line has
 * its own y range and scale, while the x range and the MaximumXRange window are shared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;

namespace Graphing
{
    public class MovingLinePlotClass
    {
        private static Font font = new Font("Courier New", 9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
        /// <summary>
        /// Used as the height of one text row for margins and label offsets; it is a fixed value
        /// and is not measured from the font.
        /// </summary>
        private static int fontHeight = 16;

        public float DrawingLineWidth = 2;
        public Color HorizontalLineColor = Color.Black;
        /// <summary>
        /// Width of the visible x window in x units. AddCoordinate trims samples older than the
        /// newest x minus this span, and getTranslatedToFormXValue maps this span onto the graph
        /// width.
        /// </summary>
        public float MaximumXRange = 20;
        /// <summary>
        /// Target pixel gap between y grid steps; DrawGraph divides DrawingHeight by it to decide
        /// how many y steps to label.
        /// </summary>
        public int PixelsBetweeenYAxis = 100;
        /// <summary>
        /// Target pixel gap between x grid steps; DrawGraph divides DrawingWidth by it to decide
        /// how many x steps to label.
        /// </summary>
        public int PixelsBetweeenXAxis = 100;
        public int OffsetX = 0;
        public int OffsetY = 0;
        public int DrawingWidth = 50;
        public int DrawingHeight = 50;
        public string XAxisLabel = "";
        public string XAxisUnits = "";
        public string YAxisLabel = "";
        public string YAxisUnits = "";
        public bool DrawHighlightedVerticalLine = false;
        /// <summary>
        /// Form x pixel of the cursor line; DrawGraph converts it back to an x value with
        /// getTranslatedToXValue.
        /// </summary>
        public int HighlightedVerticalLineLocation = 0;
        public bool LegendEnabled = true;
        /// <summary>
        /// Set by each accepted AddCoordinate and cleared by each DrawGraph that gets past its
        /// range check, so a poller can repaint only when new data arrived.
        /// </summary>
        public bool UserInterfaceNeedsUpdate { get; private set; }

        /// <summary>
        /// Start as inverted sentinels so the first coordinate sets both; DrawGraph draws nothing
        /// until maximumX is greater than minimumX.
        /// </summary>
        public float minimumX = float.MaxValue;
        public float maximumX = float.MinValue;
        /// <summary>
        /// Shared x samples; every list in yValues has the same count, and index i in any of them
        /// belongs to xValues[i].
        /// </summary>
        private List<float> xValues = new List<float>();
        /// <summary>
        /// Left margin taken by the widest y label. DrawGraph recomputes it each paint, and both x
        /// translation methods depend on it, so they must run after that step.
        /// </summary>
        private float yAxisValueMaxWidth = 0;
        /// <summary>
        /// yValues, yNames, yIsEquation, minimumY, maximumY and drawingLineColors are parallel
        /// lists indexed by line number and grow together in AddNewMovingLine.
        /// </summary>
        private List<List<float>> yValues = new List<List<float>>();
        private List<string> yNames = new List<string>();
        private List<bool> yIsEquation = new List<bool>();
        private List<float> minimumY = new List<float>();
        private List<float> maximumY = new List<float>();
        private List<Color> drawingLineColors = new List<Color>();

        public int GetNumberOfLines()
        {
            return yNames.Count;
        }
        /// <summary>
        /// An index at or past the line count yields an empty string instead of throwing.
        /// </summary>
        public string GetLineName(int index)
        {
            string returnValue = "";

            if (index < yNames.Count)
            {
                returnValue = yNames[index];
            }

            return returnValue;
        }
        /// <summary>
        /// Out-of-range reads return 0 and out-of-range writes are ignored; setting a range here
        /// changes the scale getTranslatedToFormYValue uses for that line.
        /// </summary>
        public float GetMinimumYValue(int index)
        {
            float returnValue = 0;

            if (index < minimumY.Count)
            {
                returnValue = minimumY[index];
            }

            return returnValue;
        }
        public void SetMinimumYValue(int index, float value)
        {
            if (index < minimumY.Count)
            {
                minimumY[index] = value;
            }
        }
        public float GetMaximumYValue(int index)
        {
            float returnValue = 0;

            if (index < maximumY.Count)
            {
                returnValue = maximumY[index];
            }

            return returnValue;
        }
        public void SetMaximumYValue(int index, float value)
        {
            if (index < maximumY.Count)
            {
                maximumY[index] = value;
            }
        }
        /// <summary>
        /// Out-of-range indexes read as black and ignore writes, like the range accessors.
        /// </summary>
        public Color GetLineColor(int index)
        {
            Color returnValue = Color.Black;

            if (index < drawingLineColors.Count)
            {
                returnValue = drawingLineColors[index];
            }

            return returnValue;
        }
        public void SetLineColor(int index, Color value)
        {
            if (index < drawingLineColors.Count)
            {
                drawingLineColors[index] = value;
            }
        }

        /// <summary>
        /// Appends one entry to each parallel per-line list, so the new line's index is the
        /// previous line count. If samples already exist, the new line is padded with zeros so its
        /// list lines up with xValues.
        /// </summary>
        public void AddNewMovingLine(string yName, bool isEquation, Color lineColor)
        {
            yNames.Add(yName);
            drawingLineColors.Add(lineColor);
            // MaxValue/MinValue mark an unset range, which the first sample for this line
            // replaces.
            minimumY.Add(float.MaxValue);
            maximumY.Add(float.MinValue);
            yValues.Add(new List<float>());
            yIsEquation.Add(isEquation);

            //Put values as 0 if there are other values that aren't 0
            if (xValues.Count > 0)
            {
                // The padded zeros are real points, so the range is set to include 0 rather than
                // left as the unset sentinels.
                minimumY[yValues.Count - 1] = 0;
                maximumY[yValues.Count - 1] = 0;
                // Pads to the length of the first line's list, which matches xValues because
                // AddCoordinate appends to every line per sample.
                while (yValues[yValues.Count - 1].Count < yValues[0].Count)
                {
                    yValues[yValues.Count - 1].Add(0);
                }
            }
        }

        /// <summary>
        /// Returns false and changes nothing when yName matches no line. Otherwise it widens the x
        /// range, drops samples that left the window, then appends one value to every line and
        /// finally the x value, which keeps all lists the same length.
        /// </summary>
        public bool AddCoordinate(float newXvalue, float newYValue, string yName)
        {
            bool returnValue = false;

            // Linear search by name; with duplicate names the first match receives the value.
            int newYIndex = -1;
            for (int i = 0; i < yNames.Count; i++)
            {
                if (yName == yNames[i])
                {
                    newYIndex = i;
                    break;
                }
            }

            if (newYIndex >= 0)
            {
                returnValue = true;

                UserInterfaceNeedsUpdate = true;

                //Save maximum and minimum values
                if (newXvalue < minimumX)
                {
                    minimumX = newXvalue;
                }
                if (newXvalue > maximumX)
                {
                    maximumX = newXvalue;
                }

                //Remove values before maximum x axis viewing range, but 1 less will always remain so that
                //the graph will have a line continue over the side of the visualization
                bool passedFirst = false;
                // Walks from newest to oldest. The newest sample that is already outside the
                // window is kept and only older ones are removed, so a segment still runs to the
                // left edge. Example: window 60, maximumX 100, x = 35, 38, 41: 41 stays, 38 is
                // skipped as the first outside, and 35 is removed.
                for (int i = xValues.Count - 1; i >= 0; i--)
                {
                    if (xValues[i] < maximumX - MaximumXRange)
                    {
                        if (passedFirst)
                        {
                            // Removing the same index from xValues and every y list keeps them
                            // aligned.
                            xValues.RemoveAt(i);
                            for (int yIndex = 0; yIndex < yValues.Count; yIndex++)
                            {
                                yValues[yIndex].RemoveAt(i);
                            }
                        }
                        passedFirst = true;
                    }
                }

                //Save latest min and max y Values
                if (newYValue < minimumY[newYIndex])
                {
                    minimumY[newYIndex] = newYValue;
                }
                if (newYValue > maximumY[newYIndex])
                {
                    maximumY[newYIndex] = newYValue;
                }

                //Put latest coordinates in their lists
                for (int i = 0; i < yNames.Count; i++)
                {
                    // Non-equation lines are appended before any equation is evaluated, so the
                    // equation step below sees this sample's values through Last().
                    if (i == newYIndex)
                    {
                        yValues[i].Add(newYValue);
                    }
                    else if (yIsEquation[i] == false)
                    {
                        //Override past values with next signal values, just use most recent value stored if there is no value for this signal yet, otherwise 0
                        if (yValues[i].Count > 0)
                        {
                            // A line without a new reading repeats its last value, so it plots as
                            // a flat step until its next reading.
                            yValues[i].Add(yValues[i][yValues[i].Count - 1]);
                        }
                        else
                        {
                            yValues[i].Add(0);
                        }
                    }
                }

                //Calculate value from equation yValues
                for (int i = 0; i < yNames.Count; i++)
                {
                    // An equation line's name is its equation text.
                    if (yIsEquation[i])
                    {
                        string equation = yNames[i];

                        //Replace with most recent values of each plot
                        for (int j = 0; j < yNames.Count; j++)
                        {
                            if (yIsEquation[j] == false)
                            {
                                // Each #name# is replaced with the latest value of that
                                // non-equation line as text; for example, with speed last at 3,
                                // "#speed#*2" becomes "3*2". Names of equation lines are not
                                // substituted.
                                equation = equation.Replace("#" + yNames[j] + "#", yValues[j].Last().ToString());
                            }
                        }

                        double yValue;
                        // The result arrives through the out parameter and is used to update this
                        // line's range and samples.
                        MathInterpretorClass.InterpretEquation(equation, out yValue);

                        //Save min and max for this equation
                        if (yValue < minimumY[i])
                        {
                            minimumY[i] = (float)yValue;
                        }
                        if (yValue > maximumY[i])
                        {
                            maximumY[i] = (float)yValue;
                        }

                        yValues[i].Add((float)yValue);
                    }
                }

                //Save latest x value
                xValues.Add(newXvalue);
            }

            return returnValue;
        }

        /// <summary>
        /// Computes the label steps and the widest y label first, because the coordinate
        /// translations depend on yAxisValueMaxWidth. It then draws the frame, the axis titles, the
        /// y grids per line, the x grid, and finally the clipped data lines and legend.
        /// </summary>
        public void DrawGraph(object sender, PaintEventArgs e)
        {
            {
                // Any exception while drawing is caught and discarded, so that frame keeps only
                // what was painted before the exception.
                try
                {
                    // Needs at least two distinct x values, because the checks below rely on a
                    // nonzero x span; until then nothing is drawn and the update flag stays set.
                    if (maximumX > minimumX)
                    {
                        UserInterfaceNeedsUpdate = false;

                        //Create rectangle for drawing.
                        RectangleF drawingContainer = new RectangleF(OffsetX, OffsetY, DrawingWidth, DrawingHeight);
                        StringFormat stringFormat = new StringFormat();
                        stringFormat.Alignment = StringAlignment.Center;

                        //Calculate x axis labels steps, how many pixels between each y axis line, and how many digits the labels have
                        int linesThereShouldBe = 1 + DrawingWidth / PixelsBetweeenXAxis;
                        // The step is rounded to one significant digit. Example: DrawingWidth 374
                        // with 100-pixel spacing gives 4 lines, and a window of 60 gives 60 / 4 =
                        // 15, which rounds to a step of 20.
                        float xValueAxisLineGap = getSpecifiedDigit(MaximumXRange / linesThereShouldBe, 1);
                        int xValueAxisNumOfDigits = 1;
                        // Adds one digit per power of ten that the largest x exceeds the step by.
                        // Example: step 20 and maximumX 247 give 247 → 24.7 → 2.47, so 3 digits
                        // and labels rounded to 3 significant digits.
                        float temp = Math.Abs(maximumX);
                        while (xValueAxisLineGap < temp)
                        {
                            temp /= 10;
                            xValueAxisNumOfDigits++;
                        }

                        //Calculate y axis labels steps, how many pixels between each y axis line, and how many digits the labels have
                        int yLinesThereShouldBe = 1 + DrawingHeight / PixelsBetweeenYAxis;
                        List<float> yValueAxisLineGap = new List<float>();
                        List<int> yValueAxisNumOfDigits = new List<int>();
                        yAxisValueMaxWidth = 0;

                        for (int i = 0; i < yNames.Count; i++)
                        {
                            // A line with no value yet keeps its unset range, maximum below
                            // minimum, and counts as flat.
                            yValueAxisLineGap.Add(getSpecifiedDigit(Math.Max(maximumY[i] - minimumY[i], 0) / yLinesThereShouldBe, 1));
                            // Each line counts digits the same way as the x axis, against its own
                            // step and maximum.
                            yValueAxisNumOfDigits.Add(1);
                            temp = Math.Abs(maximumY[i]);
                            while (yValueAxisLineGap[i] < temp)
                            {
                                temp /= 10;
                                yValueAxisNumOfDigits[i]++;
                            }

                            // Measures every candidate y label of every line, so one label column
                            // fits the widest label of any line.
                            for (int j = 0; j <= yLinesThereShouldBe * 2; j++)
                            {
                                SizeF stringSize = e.Graphics.MeasureString(getSpecifiedDigit(minimumY[i] + (yValueAxisLineGap[i] * j), yValueAxisNumOfDigits[i]).ToString(), font);
                                if (stringSize.Width > yAxisValueMaxWidth)
                                {
                                    yAxisValueMaxWidth = stringSize.Width;
                                }
                            }
                        }

                        //Create smaller viewing container for graph drawings
                        RectangleF graphViewableArea = new RectangleF(OffsetX + yAxisValueMaxWidth + fontHeight, OffsetY, DrawingWidth - yAxisValueMaxWidth - fontHeight - 1, DrawingHeight - (fontHeight * 2) - 1);

                        int highlightedVerticalIndex = 0;

                        //Draw axis, labels, and draw data
                        using (Pen hLinePen = new Pen(HorizontalLineColor, 1))
                        {
                            using (Brush hLineBrush = new SolidBrush(HorizontalLineColor))
                            {
                                // graphViewableArea leaves a left column for the widest y label
                                // plus one text row for the vertical y title, and a bottom band
                                // two text rows high for the x labels and x title.
                                e.Graphics.FillRectangle(Brushes.White, graphViewableArea);
                                e.Graphics.DrawRectangle(hLinePen, graphViewableArea.X, graphViewableArea.Y, graphViewableArea.Width, graphViewableArea.Height);

                                if (DrawHighlightedVerticalLine)
                                {
                                    using (Pen hightlighLinePen = new Pen(HorizontalLineColor, 2))
                                    {
                                        //Draw Highlight line
                                        e.Graphics.DrawLine(hightlighLinePen, HighlightedVerticalLineLocation, graphViewableArea.Y, HighlightedVerticalLineLocation, graphViewableArea.Height + graphViewableArea.Y);
                                    }

                                    //Calculate yPosition of points on their graphs
                                    float highlightedXTime = getTranslatedToXValue(HighlightedVerticalLineLocation);
                                    // Finds the stored sample whose x is closest to the cursor's x
                                    // value; IndexOf returns the first index holding that value.
                                    highlightedVerticalIndex = xValues.IndexOf(xValues.Aggregate((x, y) => Math.Abs(x - highlightedXTime) < Math.Abs(y - highlightedXTime) ? x : y));
                                }

                                //Prepare Pen for axis lines
                                hLinePen.DashPattern = new float[] { 2.0F, 2.0F };

                                //Draw x axis label and units, if units exist
                                stringFormat.LineAlignment = StringAlignment.Far;
                                // The x title is centred at the bottom of the whole drawing
                                // container, below the x labels.
                                string label = XAxisLabel;
                                if (!string.IsNullOrEmpty(XAxisUnits))
                                {
                                    label = label + " (" + XAxisUnits + ")";
                                }
                                e.Graphics.DrawString(label, font, Brushes.Black, drawingContainer, stringFormat);

                                //Draw y axis label, if it exist
                                stringFormat.LineAlignment = StringAlignment.Near;
                                // The y title runs vertically along the left edge of the
                                // container.
                                stringFormat.FormatFlags = StringFormatFlags.DirectionVertical;
                                label = YAxisLabel;
                                if (!string.IsNullOrEmpty(YAxisUnits))
                                {
                                    label = label + " (" + YAxisUnits + ")";
                                }
                                e.Graphics.DrawString(label, font, Brushes.Black, drawingContainer, stringFormat);

                                // Each line draws its highlight marker and its own y grid in its
                                // own colour, all sharing the left label column.
                                for (int lineReadings = 0; lineReadings < yNames.Count; lineReadings++)
                                {
                                    using (Brush lineBrush = new SolidBrush(drawingLineColors[lineReadings]))
                                    {
                                        using (Pen lineReadingPen = new Pen(drawingLineColors[lineReadings], 1))
                                        {
                                            if (DrawHighlightedVerticalLine)
                                            {
                                                //Draw the y Value of this line at the point highlighted
                                                PointF highlightedYTextPosition = new PointF(getTranslatedToFormXValue(xValues[highlightedVerticalIndex]), getTranslatedToFormYValue(yValues[lineReadings][highlightedVerticalIndex], lineReadings));
                                                // Writes the line's value at the highlighted sample
                                                // and circles that point with a 10-pixel dot.
                                                e.Graphics.DrawString(yValues[lineReadings][highlightedVerticalIndex].ToString(), font, lineBrush, highlightedYTextPosition);
                                                e.Graphics.FillEllipse(lineBrush, highlightedYTextPosition.X - 5, highlightedYTextPosition.Y - 5, 10, 10);
                                                using (Pen borderThin = new Pen(Color.Black, 1))
                                                {
                                                    e.Graphics.DrawEllipse(borderThin, highlightedYTextPosition.X - 5, highlightedYTextPosition.Y - 5, 10, 10);
                                                }
                                            }

                                            //Set pen for axis lines
                                            lineReadingPen.DashPattern = new float[] { 2.0F, 2.0F };

                                            //Draw N number of y axis labels where N is 1 + 2 * yLinesThereShouldBe.
                                            for (int j = 0; j <= yLinesThereShouldBe * 2; j++)
                                            {
                                                // Candidate labels start at the line's minimum and
                                                // step up by its gap, 2 × yLinesThereShouldBe + 1 of
                                                // them, each rounded to the line's digit count.
                                                float yValueForLabel = getSpecifiedDigit(minimumY[lineReadings] + (yValueAxisLineGap[lineReadings] * j), yValueAxisNumOfDigits[lineReadings]);
                                                float yPositionForLable = getTranslatedToFormYValue(yValueForLabel, lineReadings);

                                                // Labels whose position falls outside the graph area
                                                // are skipped, so only steps within the line's range
                                                // appear.
                                                if (yPositionForLable >= graphViewableArea.Y &&
                                                    yPositionForLable <= (graphViewableArea.Height + graphViewableArea.Y))
                                                {
                                                    e.Graphics.DrawString(yValueForLabel.ToString(), font, lineBrush, new PointF(OffsetX + fontHeight, yPositionForLable - (fontHeight / 2)));
                                                    e.Graphics.DrawLine(lineReadingPen, graphViewableArea.X, yPositionForLable,
                                                                                        graphViewableArea.Width + graphViewableArea.X, yPositionForLable);
                                                }
                                            }
                                        }
                                    }
                                }

                                //Draw N number of X axis labels where N is 1 + how many steps it takes to get to the max of x.

                                float highestXAxisLineValue = (float)(Math.Round(maximumX / xValueAxisLineGap) * xValueAxisLineGap);
                                // Labels step back from maximumX rounded to a multiple of the step
                                // until one window is covered. Example: maximumX 247, step 20 and
                                // window 60 give 240, 220 and 200.
                                for (int j = 0; xValueAxisLineGap * j < MaximumXRange; j++)
                                {
                                    float xValueForLabel = getSpecifiedDigit(highestXAxisLineValue - (xValueAxisLineGap * j), xValueAxisNumOfDigits);
                                    float xPositionForLabel = getTranslatedToFormXValue(xValueForLabel);

                                    if (xPositionForLabel >= graphViewableArea.X &&
                                        xPositionForLabel <= (graphViewableArea.Width + graphViewableArea.X))
                                    {
                                        // Each x label is centred horizontally on its grid line
                                        // and placed two text rows above the bottom of the drawing
                                        // area.
                                        e.Graphics.DrawString(xValueForLabel.ToString(), font, hLineBrush, new PointF(xPositionForLabel - (e.Graphics.MeasureString(xValueForLabel.ToString(), font).Width / 2), DrawingHeight + OffsetY - (fontHeight * 2)));
                                        e.Graphics.DrawLine(hLinePen, xPositionForLabel, graphViewableArea.Y, xPositionForLabel,
                                                                        graphViewableArea.Height + graphViewableArea.Y);
                                    }
                                }

                            }
                        }

                        //Set clipping region so line graph doesn't go off area
                        using (Region defaultRegion = new Region(new RectangleF(graphViewableArea.X - 1, graphViewableArea.Y - 1, graphViewableArea.Width + 2, graphViewableArea.Height + 2)))
                        {
                            // The container restores the previous clip at EndContainer; the clip
                            // is one pixel larger than the area so lines on its border stay
                            // visible.
                            var gContainer = e.Graphics.BeginContainer();
                            e.Graphics.SetClip(defaultRegion, System.Drawing.Drawing2D.CombineMode.Replace);

                            //Draw all the line graphs
                            for (int lineReadings = 0; lineReadings < yNames.Count; lineReadings++)
                            {
                                using (Pen dataPen = new Pen(drawingLineColors[lineReadings], DrawingLineWidth))
                                {
                                    // Joins consecutive samples with straight segments; a single
                                    // sample draws nothing.
                                    for (int i = 1; i < xValues.Count; i++)
                                    {
                                        e.Graphics.DrawLine(dataPen, getTranslatedToFormXValue(xValues[i - 1]), getTranslatedToFormYValue(yValues[lineReadings][i - 1], lineReadings),
                                            getTranslatedToFormXValue(xValues[i]), getTranslatedToFormYValue(yValues[lineReadings][i], lineReadings));
                                    }
                                }
                            }
                            //Draw legend

                            //First draw background
                            if (LegendEnabled)
                            {
                                // The legend sits in the top-right corner of the graph area, with
                                // a 50-pixel colour sample to the left of each name; the row
                                // height comes from measuring the widest name.
                                float widthOfLegend = 0;
                                float heightOfLine = 0;

                                //First find out how wide to make the legend
                                for (int i = 0; i < yNames.Count; i++)
                                {
                                    SizeF tempLegend = e.Graphics.MeasureString(yNames[i], font);
                                    if (tempLegend.Width > widthOfLegend)
                                    {
                                        widthOfLegend = tempLegend.Width;
                                        heightOfLine = tempLegend.Height;
                                    }
                                }

                                //Draw legend background and border
                                Rectangle legendBackground = new Rectangle((int)(graphViewableArea.Right - (widthOfLegend + 50)), (int)(graphViewableArea.Top + 1), (int)(widthOfLegend + 50), (int)(heightOfLine * yNames.Count));
                                e.Graphics.FillRectangle(Brushes.WhiteSmoke, legendBackground);
                                using (Pen borderThin = new Pen(Color.Black, 1))
                                {
                                    e.Graphics.DrawRectangle(borderThin, legendBackground);
                                }

                                //Draw legend text and line examples
                                for (int i = 0; i < yNames.Count; i++)
                                {
                                    e.Graphics.DrawString(yNames[i], font, Brushes.Black, legendBackground.X + 50, legendBackground.Y + (i * heightOfLine));
                                    using (Pen borderThick = new Pen(drawingLineColors[i], 2))
                                    {
                                        e.Graphics.DrawLine(borderThick, legendBackground.X, legendBackground.Y + (i + 0.5f) * heightOfLine, legendBackground.X + 50, legendBackground.Y + (i + 0.5f) * heightOfLine);
                                    }
                                }
                            }

                            e.Graphics.EndContainer(gContainer);
                        }
                    }
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// Rounds value to the given number of significant digits. Example: 123.4 with 1 digit
        /// counts 3 integer digits, rounds 1.234 to 1 and scales back to 100, while 0.0345 with 1
        /// digit counts 2 leading decimal places and returns 0.03. Zero is returned unchanged.
        /// </summary>
        private float getSpecifiedDigit(float value, int digits)
        {
            float returnValue = value;
            int currentDigit = 0;
            if (Math.Abs(value) >= 1)
            {
                while (Math.Abs(value) >= Math.Pow(10, currentDigit))
                {
                    currentDigit++;
                }
                returnValue = (float)Math.Round((value / Math.Pow(10, currentDigit - digits)), MidpointRounding.AwayFromZero);
                returnValue /= (float)Math.Pow(10, digits - currentDigit);
            }
            else if (value != 0)
            {
                while (Math.Abs(value) <= Math.Pow(10, -currentDigit))
                {
                    currentDigit++;
                }
                returnValue = (float)Math.Round((value * Math.Pow(10, currentDigit + digits - 1)));
                returnValue /= (float)Math.Pow(10, currentDigit + digits - 1);
            }
            return returnValue;
        }

        /// <summary>
        /// Maps x linearly so that maximumX lands on the right edge of the drawing and maximumX −
        /// MaximumXRange lands on the left edge of the graph area, just after the y label column.
        /// </summary>
        private float getTranslatedToFormXValue(float value)
        {
            return OffsetX + DrawingWidth - ((maximumX - value) * ((DrawingWidth - yAxisValueMaxWidth - fontHeight) / MaximumXRange));
        }
        /// <summary>
        /// Maps the line's minimum to the bottom and its maximum to the top of the plot height,
        /// inset by the pen width. Example: OffsetY 29, height 300, row 16 and pen 2 leave 264
        /// pixels, so the minimum maps to 295 and the maximum to 31. A flat range puts every value
        /// at 293.
        /// </summary>
        private float getTranslatedToFormYValue(float value, int index)
        {
            float returnValue = 0;

            if (maximumY[index] != minimumY[index])
            {
                returnValue = OffsetY + (DrawingHeight - (fontHeight * 2) - (DrawingLineWidth * 2) - ((value - minimumY[index]) * ((DrawingHeight - (fontHeight * 2) - (DrawingLineWidth * 2)) / (maximumY[index] - minimumY[index])))) + DrawingLineWidth;
            }
            else
            {
                returnValue = OffsetY + (DrawingHeight - (fontHeight * 2) - (DrawingLineWidth * 2));
            }
            return returnValue;
        }

        /// <summary>
        /// Algebraic inverse of getTranslatedToFormXValue, turning a form pixel x back into an x
        /// value; it uses the same yAxisValueMaxWidth from the last paint.
        /// </summary>
        private float getTranslatedToXValue(float value)
        {
            return ((MaximumXRange * (value - OffsetX)) + (DrawingWidth * (maximumX - MaximumXRange)) - (maximumX * (yAxisValueMaxWidth + fontHeight))) / (DrawingWidth - yAxisValueMaxWidth - fontHeight);
        }

    }
}
