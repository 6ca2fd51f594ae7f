using HomeSeerAPI;

public class csScriptWithEmbeddedClassDefinition
{
    private readonly IHSApplication hs = CSscripts.CSinit.hsobject;
    private readonly HomeSeer.PluginSdk.IHsController valbedex = CSscripts.CSinit.hs4object;

    /// <summary> 
    /// The Main method is the default entry point for event script execution
    /// </summary> 
    /// <param name="parm"> First parameter specified on the Trigger Select Box (parm1)</param> 
    public void Main(object parm)
    {
        // The nested class receives the application object through its constructor because it
        // cannot reach the outer instance's field.
        TestClass TestClassObj = new TestClass("Hello World",hs);
        TestClassObj.Logit();
    }

    /// <summary>
    /// Nested private class shows that a script file may carry its own helper types.
    /// </summary>
    class TestClass
    {
        private string _LogMessage;
        private IHSApplication _hs;

        public TestClass(string LogMessage, IHSApplication hs)
        {
            _LogMessage = LogMessage;
            _hs = hs;
        }

        public void Logit()
        {
            _hs.WriteLog("Logit", _LogMessage);
        }
    }
}
