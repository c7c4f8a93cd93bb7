// Small working replacement for Acrobat's automation types, which need Acrobat on Windows: only
// what ZalmeVel calls. The PDF work (opening, inserting pages, rotating, saving) is done for
// real by PDFsharp.
using System.Collections.Generic;
using System.IO;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace Acrobat
{
    public interface CAcroApp
    {
        bool CloseAllDocs();
        bool Exit();
    }

    public interface AcroApp : CAcroApp
    {
    }

    public class AcroAppClass : AcroApp
    {
        public bool CloseAllDocs()
        {
            foreach (AcroPDDoc doc in AcroPDDoc.OpenDocs.ToArray()) doc.Close();
            return true;
        }

        public bool Exit() => CloseAllDocs();
    }

    public interface CAcroPDDoc
    {
        bool Open(string szFullPath);
        int GetNumPages();
        bool InsertPages(int nInsertPageAfter, CAcroPDDoc iPDDocSource, int nStartPage, int nNumPages, int bBookmarks);
        bool Save(short nType, string szFullPath);
        bool Close();
        CAcroPDPage AcquirePage(int nPage);
    }

    public class AcroPDDoc : CAcroPDDoc
    {
        internal static readonly List<AcroPDDoc> OpenDocs = new List<AcroPDDoc>();
        private byte[] pFile;
        private PdfDocument pDocument;

        public bool Open(string szFullPath)
        {
            try
            {
                pFile = File.ReadAllBytes(szFullPath);
                pDocument = PdfReader.Open(new MemoryStream(pFile), PdfDocumentOpenMode.Modify);
            }
            catch (System.Exception)
            {
                return false;
            }
            lock (OpenDocs) OpenDocs.Add(this);
            return true;
        }

        /// <summary>The number of pages, -1 before Open.</summary>
        public int GetNumPages() => pDocument == null ? -1 : pDocument.PageCount;

        /// <summary>Inserts nNumPages pages of the source, from nStartPage on, after page nInsertPageAfter.</summary>
        public bool InsertPages(int nInsertPageAfter, CAcroPDDoc iPDDocSource, int nStartPage, int nNumPages, int bBookmarks)
        {
            PdfDocument source = PdfReader.Open(new MemoryStream(((AcroPDDoc)iPDDocSource).pFile), PdfDocumentOpenMode.Import);
            // bBookmarks is ignored here, so no bookmarks are copied; Acrobat copies the source's
            // bookmarks when it is positive.
            for (int i = 0; i < nNumPages; i++) pDocument.Pages.Insert(nInsertPageAfter + 1 + i, source.Pages[nStartPage + i]);
            return true;
        }

        public bool Save(short nType, string szFullPath)
        {
            // nType is ignored and the whole document is always written; Acrobat reads nType as
            // save flags, such as a full or incremental save.
            pDocument.Save(szFullPath);
            return true;
        }

        public bool Close()
        {
            lock (OpenDocs) OpenDocs.Remove(this);
            pDocument = null;
            return true;
        }

        public CAcroPDPage AcquirePage(int nPage) => new AcroPDPage(pDocument.Pages[nPage]);
    }

    public interface CAcroPDPage
    {
        int GetRotate();
        bool SetRotate(int nRotate);
    }

    public class AcroPDPage : CAcroPDPage
    {
        private readonly PdfPage pPage;

        internal AcroPDPage(PdfPage page)
        {
            pPage = page;
        }

        public int GetRotate() => pPage.Rotate;

        public bool SetRotate(int nRotate)
        {
            pPage.Rotate = nRotate;
            return true;
        }
    }
}
