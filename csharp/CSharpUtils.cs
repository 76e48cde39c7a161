using System;
using System.Runtime.InteropServices;
using System.Web.Script.Serialization;
using Word = Microsoft.Office.Interop.Word;

namespace SharedUtils
{
    public static class CSharpUtils
    {
        // One line that a caller tells apart from the SUCCESS line.
        public static void WriteSerializedError(Exception ex)
        {
            string json = new JavaScriptSerializer().Serialize(new { type = ex.GetType().Name, message = ex.Message });
            Console.WriteLine("ERROR: " + json);
        }

        public static void CleanupWordDocument(Word.Document document, string name)
        {
            try
            {
                document.Close(SaveChanges: false);
                if (Marshal.IsComObject(document)) Marshal.ReleaseComObject(document);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine($"{name}: {ex.Message}");
            }
        }

        public static void CleanupWordApplicationByApp(Word.Application application, string name)
        {
            try
            {
                application.Quit(SaveChanges: false);
                if (Marshal.IsComObject(application)) Marshal.ReleaseComObject(application);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine($"{name}: {ex.Message}");
            }
        }
    }
}
