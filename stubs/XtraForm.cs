// Stand-in for DevExpress.XtraEditors.XtraForm (the UI library is not served): a plain Form with the
// Appearance.Options.UseFont setting that the designer code sets.
namespace DevExpress.XtraEditors
{
    public class XtraForm : System.Windows.Forms.Form
    {
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public class AppearanceObject
    {
        public AppearanceOptions Options { get; } = new AppearanceOptions();
    }

    public class AppearanceOptions
    {
        public bool UseFont { get; set; }
    }
}
