/*
 * External event handlers that, when Revit raises their event, load a companion assembly beside
 * the ribbon DLL and call a method on a class in it by reflection, passing the UIApplication. Each
 * companion path is found by swapping the ribbon DLL's file name in its own location. GetName
 * supplies the label Revit shows for the event.
 */
namespace Revit.GARRILOR
{
    using Autodesk.Revit.UI;
    using System.Reflection;

    internal class StartRFAutomationHandler : Autodesk.Revit.UI.IExternalEventHandler
    {
        public StartRFAutomationHandler()
        {
        }

        public void Execute(Autodesk.Revit.UI.UIApplication uiapp)
        {
            var CommandNamespace = "Revit.GARRILOR.RFAutomation";
            // If the location does not contain "2022Ribbon.dll", Replace leaves the path unchanged
            // and the ribbon assembly itself is loaded.
            var currentDLL = typeof(GARRILORRibbon).Assembly.Location.Replace("2022Ribbon.dll", "2022Bridge.dll");
            Assembly assembly = Assembly.LoadFrom(currentDLL);
            // CreateInstance needs a public parameterless constructor on the named type.
            object instance = assembly.CreateInstance(CommandNamespace);
            // Late binding avoids a compile-time reference; the target type must expose a public
            // Execute that accepts one UIApplication.
            instance.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, null, instance, new object[] { uiapp });
        }

        public string GetName()
        {
            return "Start RF Automation";
        }
    }

    internal class OpenDraftXLHandler : Autodesk.Revit.UI.IExternalEventHandler
    {
        public OpenDraftXLHandler()
        {
        }

        public void Execute(Autodesk.Revit.UI.UIApplication uiapp)
        {
            var CommandNamespace = "Revit.GARRILOR.DXL";
            // Same pattern as above, but it loads the Addins assembly and calls its
            // ExecuteOnStartup method.
            var currentDLL = typeof(GARRILORRibbon).Assembly.Location.Replace("2022Ribbon.dll", "2022Addins.dll");
            Assembly assembly = Assembly.LoadFrom(currentDLL);
            object instance = assembly.CreateInstance(CommandNamespace);
            instance.GetType().InvokeMember("ExecuteOnStartup", BindingFlags.InvokeMethod, null, instance, new object[] { uiapp });
        }

        public string GetName()
        {
            return "Open DraftXL";
        }
    }
}
