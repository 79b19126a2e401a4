// Stand-in for Word automation (no COM here): a Word application that opens plain .docx documents.
using System;
using System.Runtime.InteropServices;
using garveLin.Net.Tools.WinWordInterop;

namespace Word
{
    /// <summary>
    /// Opens documents through Documents; it has no user interface, selection or dialogs.
    /// </summary>
    [ProgId("Word.Application")]
    public class Application : _Application
    {
        public Documents Documents { get; }

        public Application()
        {
            Documents = new DocumentCollection(this);
        }

        /// <summary>
        /// Quit does nothing in this stub, unlike Word, where Quit shuts down the Word application.
        /// </summary>
        public void Quit()
        {
        }

        Selection _Application.Selection => throw new NotSupportedException("The Word stand-in has no selection.");
        RecentFiles _Application.RecentFiles => throw new NotSupportedException("The Word stand-in has no recent files.");
        Dialogs _Application.Dialogs => throw new NotSupportedException("The Word stand-in has no dialogs.");
        string _Application.ActivePrinter { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        void _Application.dummy0x3e8() => throw new NotSupportedException();
        void _Application.dummy0x3e9() => throw new NotSupportedException();
        void _Application.dummy0x3ea() => throw new NotSupportedException();
        void _Application.dummy0() => throw new NotSupportedException();
        void _Application.dummy2() => throw new NotSupportedException();
        void _Application.dummy0x3() => throw new NotSupportedException();
        void _Application.dummy4() => throw new NotSupportedException();
        object _Application.Run(string MacroName, ref object varg1, ref object varg2, ref object varg3, ref object varg4, ref object varg5, ref object varg6, ref object varg7, ref object varg8, ref object varg9, ref object varg10, ref object varg11, ref object varg12, ref object varg13, ref object varg14, ref object varg15, ref object varg16, ref object varg17, ref object varg18, ref object varg19, ref object varg20, ref object varg21, ref object varg22, ref object varg23, ref object varg24, ref object varg25, ref object varg26, ref object varg27, ref object varg28, ref object varg29, ref object varg30) => throw new NotSupportedException("The Word stand-in runs no macros.");
    }

    /// <summary>
    /// The open documents; Open takes Word's positional arguments, of which only the file name counts.
    /// </summary>
    public class DocumentCollection : Documents
    {
        private readonly Application application;

        public DocumentCollection(Application application)
        {
            this.application = application;
        }

        /// <summary>
        /// Only FileName is used and the other arguments are ignored, unlike Word's Documents.Open,
        /// which honours options such as ReadOnly.
        /// </summary>
        public Document Open(object FileName, params object[] options)
        {
            var document = new Document(application);
            document.Load((string)FileName, 0);
            return document;
        }
    }
}
