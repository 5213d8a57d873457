/*
 * Renders a head element; setting Title or Custom stores the control and appends it as a child, so
 * children render in the order the properties are set.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace XmlTemplate.WebControls
{
    public class BaseHead : HtmlGenericControl
    {
        private HtmlGenericControl _Title;
        private PlaceHolder _Custom;

        public BaseHead()
        {
            base.TagName = "head";
        }

        public HtmlGenericControl Title
        {
            set
            {
                _Title = value;
                // Reassigning Title leaves the earlier title control in Controls, and the getter
                // returns only the newest one.
                this.Controls.Add(_Title);
            }
            get
            {
                return _Title;
            }
        }

        public PlaceHolder Custom
        {
            set
            {
                _Custom = value;
                this.Controls.Add(_Custom);
            }
            get
            {
                return _Custom;
            }
        }
    }
}
