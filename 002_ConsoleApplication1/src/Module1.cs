/*
 * Turns a comma-separated command line into a 13-line settings file named by the first field.
 * Fixed "0" lines fill slots one, two and four, the second field is multiplied by 30, and fields
 * three to eleven are written as "1" or "0"; any failure is reported and waits for Enter.
 */
using Microsoft.VisualBasic;
using System;
using System.IO;
using Microsoft.VisualBasic.CompilerServices;

namespace ConsoleApplication1
{
    internal sealed class Module1
    {
        [STAThread]
        public static void Main()
        {
            // Declared outside the try so the catch can close a partly written file.
            StreamWriter fOut = null;
            try {
                // Fewer than eleven fields throws IndexOutOfRangeException, which the catch
                // reports.
                var val = Interaction.Command().Split(',');
                string fName = val[0];
                // Any value other than exactly "1", such as "yes" or " 1", becomes "0".
                for (int i = 2; i <= 10; i++) {
                    if (val[i] != "1") {
                        val[i] = "0";
                    }
                }
                fOut = new StreamWriter(fName);
                fOut.WriteLine("0");
                fOut.WriteLine("0");
                // For example "2.5" writes 75; non-numeric text throws before anything after it is
                // written.
                fOut.WriteLine(Conversions.ToDouble(val[1]) * 30);
                fOut.WriteLine("0");
                fOut.WriteLine(val[2]);
                fOut.WriteLine(val[3]);
                fOut.WriteLine(val[4]);
                fOut.WriteLine(val[5]);
                fOut.WriteLine(val[6]);
                fOut.WriteLine(val[7]);
                fOut.WriteLine(val[8]);
                fOut.WriteLine(val[9]);
                fOut.WriteLine(val[10]);
                fOut.Close();
            } catch (Exception ex) {
                // Closing the file here releases it before waiting for Enter.
                fOut?.Close();
                Console.WriteLine("The was a problem saving settings. Press enter to continue anyway or ALT+F4 to cancel. Exception: " + ex.Message);
                Console.ReadLine();
            }
        }
    }

}
