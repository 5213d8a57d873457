/*
 * Renders a body element that holds a form supplied through its Form property.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace XmlTemplate.WebControls
{
    public class BaseBody : HtmlGenericControl
    {
        private BaseForm _Form;

        public BaseBody()
        {
            base.TagName = "body";
        }

        public BaseForm Form
        {
            set
            {
                _Form = value;
                // Each set appends another child without removing the previous one, so setting
                // Form twice renders both forms.
                this.Controls.Add(value);
            }
            get
            {
                return _Form;
            }
        }
    }
}
