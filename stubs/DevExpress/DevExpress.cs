// Stand-in for the DevExpress WinForms controls, which no registry serves: only the members that
// Remote uses. XtraForm is a plain Form; its Appearance.BackColor applies while
// Appearance.Options.UseBackColor is set; the skin calls change nothing.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form
    {
        public XtraForm()
        {
            Appearance = new Utils.AppearanceObject(this);
        }

        public Utils.AppearanceObject Appearance { get; private set; }
    }
}

namespace DevExpress.Utils
{
    public class AppearanceObject
    {
        private readonly Control mOwner;
        private Color mBackColor;

        public AppearanceObject(Control owner)
        {
            mOwner = owner;
            Options = new AppearanceOptions(this);
        }

        public AppearanceOptions Options { get; private set; }

        public Color BackColor
        {
            get { return mBackColor; }
            set { mBackColor = value; Apply(); }
        }

        internal void Apply()
        {
            if (Options.UseBackColor)
            {
                mOwner.BackColor = mBackColor;
            }
        }
    }

    public class AppearanceOptions
    {
        private readonly AppearanceObject mAppearance;
        private bool mUseBackColor;

        internal AppearanceOptions(AppearanceObject appearance)
        {
            mAppearance = appearance;
        }

        public bool UseBackColor
        {
            get { return mUseBackColor; }
            set { mUseBackColor = value; mAppearance.Apply(); }
        }
    }
}

namespace DevExpress.LookAndFeel
{
    public class UserLookAndFeel
    {
        public static readonly UserLookAndFeel Default = new UserLookAndFeel();

        /// <summary>
        /// DevExpress applies the named skin to forms and controls that use the default look and
        /// feel; here the name is neither checked nor stored.
        /// </summary>
        public void SetSkinStyle(string skinName)
        {
        }
    }
}

namespace DevExpress.UserSkins
{
    public static class BonusSkins
    {
        /// <summary>
        /// In DevExpress this makes the bonus skins selectable by name; this stub registers
        /// nothing.
        /// </summary>
        public static void Register()
        {
        }
    }
}

namespace DevExpress.Skins
{
    public static class SkinManager
    {
        public static void EnableFormSkins()
        {
        }
    }
}
