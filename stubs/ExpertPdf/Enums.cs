// Stand-in for the ExpertPdf HTML-to-PDF library (third-party, not in this project): the enums that
// AlrelinNewsArticles' settings control lists.
namespace ExpertPdf.HtmlToPdf
{
    public enum PdfPageSize
    {
        A4,
        A3,
        A5,
        Letter,
        Legal
    }

    public enum PDFPageOrientation
    {
        Portrait,
        Landscape
    }

    public enum PdfCompressionLevel
    {
        Normal,
        NoCompression,
        Best
    }

    public enum PdfFontType
    {
        Helvetica,
        HelveticaBold,
        HelveticaOblique,
        TimesRoman,
        Courier
    }
}
