using System;
using System.Globalization;
using WebSupergoo.ABCpdf11;
using WebSupergoo.ABCpdf11.Objects;
using SDK = WebSupergoo.ABCpdf11;

/// <summary>
/// Demonstrates how to set a PDF's transfer function using Postscript.
/// </summary>

namespace DaldeRex
{
    /// <summary>
    /// Adds a PostScript transfer function to the Doc's current page by way of a new ExtGState and
    /// a content stream placed ahead of the page content.
    /// </summary>
    class XFerFunction
    {

        public Doc mDoc;

        private int mGSNumber = 1;	// number when looking for next unique object name

        public XFerFunction(Doc inDoc)
        {
            mDoc = inDoc;
        }

        /// <summary>
        /// Returns the first GS&lt;n&gt; name, counting from mGSNumber, that the page's ExtGState
        /// resources lack. For example, with GS1 and GS2 taken it returns GS3, and the next search
        /// starts at 4.
        /// </summary>
        private string GetNextGSName(int inPageID)
        {
            int ixNumber = mGSNumber;

            do
            {
                string targetName = "GS" + ixNumber.ToString(NumberFormatInfo.InvariantInfo);

                if (mDoc.GetInfo(inPageID, "/Resources/ExtGState/" + targetName) == "")
                { // found an unused name that is not in the resources dictionary
                    mGSNumber = ixNumber + 1;
                    return targetName;
                }
                ++ixNumber;
            } while (true);	// loop terminates inside the loop
        }

        // Convert a C# string to ASCII bytes without using an encoding.
        static byte[] GetBytes(string str)
        {
            byte[] bytes = new byte[str.Length];
            char[] barray = str.ToCharArray();
            // Each character must be below 256, or Convert.ToByte throws.
            for (int i = 0; i < str.Length; ++i) bytes[i] = Convert.ToByte(barray[i]);
            return bytes;
        }

        private int addPSFunc(Doc inDoc, string inFuncText)
        {
            // A type 4 function maps one input in 0..1 to one output in 0..1. Its PostScript body
            // is written into the stream afterwards.
            int objID = inDoc.AddObject("<</FunctionType 4 /Domain [0 1] /Range [0 1]>>stream\nendstream\n");

            StreamObject xfs = (StreamObject)inDoc.ObjectSoup[objID];

            xfs.SetData(GetBytes(inFuncText));
            return objID;
        }

        public void AddXFer(string inXFerFunc)
        {
            int funcID = addPSFunc(mDoc, inXFerFunc);

            // create an ExtGState dictionary that references the function
            int gsID = mDoc.AddObject("<</Type /ExtGState>>");

            // /TR sets the transfer function for all colour components while this state is active.
            mDoc.SetInfo(gsID, "/TR:Ref", funcID);

            // Create a content stream that adds an ExtGState 
            int streamID = mDoc.AddObject("<<>>stream\nendstream\n");

            StreamObject xcs = (StreamObject)mDoc.ObjectSoup[streamID];

            string usingName = GetNextGSName(mDoc.Page);

            // The asterisks create the Resources and ExtGState dictionaries if they are absent.
            mDoc.SetInfo(mDoc.Page, "/Resources*/ExtGState*/" + usingName + ":Ref", gsID);

            xcs.SetData(GetBytes(string.Format("/{0} gs\n", usingName)));

            string contentsType = mDoc.GetInfo(mDoc.Page, "/Contents:Type");

            if (contentsType == "Array")
            { // content stream is already an array: the gs stream goes in front of its entries
                string oldContents = mDoc.GetInfo(mDoc.Page, "/Contents");

                mDoc.SetInfo(mDoc.Page, "/Contents", "[" + streamID.ToString() + " 0 R " + oldContents.TrimStart().Substring(1));
            }
            else if (contentsType == "Ref")
            { // replace with an array
                string oldContentsID = mDoc.GetInfo(mDoc.Page, "/Contents");

                // For example, streamID 12 and an old value of "5 0 R" give "[12 0 R 5 0 R]", so
                // the gs stream runs before the page content.
                string newIDArray = "[" + streamID.ToString() + " 0 R " + oldContentsID + "]";

                mDoc.SetInfo(mDoc.Page, "/Contents", newIDArray);
            }
        }
    }
}
