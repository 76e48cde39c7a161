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

        public static void CleanupWordDocument(Word.Document document, string name) =>
            Cleanup(document, () => document.Close(SaveChanges: false), name);

        public static void CleanupWordApplicationByApp(Word.Application application, string name) =>
            Cleanup(application, () => application.Quit(SaveChanges: false), name);

        // Closes without saving and releases the COM object; a failure is written, not thrown out of the caller's finally.
        static void Cleanup(object wordObject, Action close, string name)
        {
            try
            {
                close();
                if (Marshal.IsComObject(wordObject)) Marshal.ReleaseComObject(wordObject);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine($"{name}: {ex.Message}");
            }
        }
    }
}
