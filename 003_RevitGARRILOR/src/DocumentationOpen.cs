/*
 * Revit external command that opens a documentation web page through the shell and reports success
 * to Revit without touching the model or the selection.
 */
namespace Revit.GARRILOR
{
    [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
    [Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
    [Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.NoCommandData)]


    public class DocumentationOpen : Autodesk.Revit.UI.IExternalCommand
    {


        public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData revit, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {

            // The address opens in whatever program the shell associates with it, normally the
            // default browser.
            System.Diagnostics.Process.Start("http://www.toolsdocs.example/Revit_To_Excel_and_Shared_Parameters_Tools_Documentation.html");
            return Autodesk.Revit.UI.Result.Succeeded;
        }
    }
}
