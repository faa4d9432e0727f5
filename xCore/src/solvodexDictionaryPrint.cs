/*
 * Prints the entries of a solvodexDictionaryLines to a named printer, stacking them down from the
 * top-left corner of the page. Keys starting with "_image_" in any letter case have their value
 * turned into an image, and every other entry has its value drawn as text in the chosen font.
 * Assigning the PrintDocument property wires the page handler, so Print only has to set the
 * printer and start the job.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Management;
using System.Runtime.CompilerServices;
using System.Drawing.Printing;
using System.Drawing;
using xCore;

namespace xCore
{
    public class solvodexDictionaryPrint: solvodexDictionaryLines
    {
        string MyPrinterName;

        private PrintDocument _MyPrintDocument;

        private PrintDocument MyPrintDocument
        {
            get
            {
                return _MyPrintDocument;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Detaching from the previous document before attaching to the new one keeps the
                // handler subscribed once per document; removal matches by method and target, so a
                // fresh delegate instance still works.
                PrintPageEventHandler PrintPageEventHandler = new PrintPageEventHandler(MyPrintDocument_PrintPage);
                PrintDocument Events = _MyPrintDocument;
                if (Events != null)
                {
                    Events.PrintPage -= PrintPageEventHandler;
                }

                _MyPrintDocument = value;
                Events = _MyPrintDocument;
                if (Events != null)
                {
                    Events.PrintPage += PrintPageEventHandler;
                }
            }
        }

        private Font MyFont;

        public solvodexDictionaryPrint(string PrinterName, Font Font = null)
        {
            MyPrintDocument = new PrintDocument();

            MyPrinterName = PrinterName;

            MyFont = Font;
            // Without a font argument, text is printed in 8-point bold Courier New.
            if (MyFont == null)
                MyFont = new Font("Courier New", 8, FontStyle.Bold);


        }

        public void Print()
        {
            try
            {
                modLogger.Logger.Log("Enter");

                MyPrintDocument.PrinterSettings.PrinterName = MyPrinterName;
                // StandardPrintController sends the job without the progress dialog that Windows
                // Forms shows by default.
                MyPrintDocument.PrintController = new StandardPrintController();
                MyPrintDocument.Print();
            }
            catch (Exception ex)
            {
                // Whatever the logger returns for the exception is what the caller receives.
                throw modLogger.Logger.LogException_LogOnly(ex);
            }
            finally
            {
                modLogger.Logger.Log("Exit");
            }
        }

        private void MyPrintDocument_PrintPage(object sender, PrintPageEventArgs e)
        {
            // Vertical position of the next entry; for example, three text lines each measuring 12
            // high are drawn at 0, 12 and 24.
            float PrevY = 0; 

            foreach(KeyValuePair<string, string> kvp in this)
            {
                if (kvp.Key.ToLower().StartsWith("_image_"))
                {
                    var img = solvodexCore.Base64ToImage(kvp.Value);
                    e.Graphics.DrawImage(img,new PointF(0, PrevY));
                    PrevY += img.Height;
                    img.Dispose();
                } else
                {
                    e.Graphics.DrawString(kvp.Value, MyFont, Brushes.Black, new PointF(0, PrevY));
                    // The height is measured with a trailing space added; HasMorePages is left
                    // false, so all entries go onto a single page.
                    PrevY += e.Graphics.MeasureString(kvp.Value + " ", MyFont).Height;
                }
            }
        }
    }
}
