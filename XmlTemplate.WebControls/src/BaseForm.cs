/*
 * A server form whose Content setter stores the given placeholder and appends it to its children,
 * so it renders inside the form.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace XmlTemplate.WebControls
{
	public class BaseForm : HtmlForm
	{
		private PlaceHolder _Content;
        
		public PlaceHolder Content
		{
			set
			{
				_Content = value;
				Controls.Add(value);
			}
			get
			{
				return _Content;
			}
		}
	}
}
