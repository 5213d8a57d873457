/*
 * Renders a body element whose Form setter both keeps the form and appends it as a child control.
 */
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
 
namespace XmlTemplate.Web.Controls
{
	public class BaseBody : HtmlGenericControl
	{
		private BaseForm _Form;
		
		public BaseBody() : base(){ base.TagName = "body";}

		public BaseForm Form
		{
			get
			{
				return _Form;
			}
			set
			{
				_Form = value;
				this.Controls.Add(value);
			}
		}
	}
}
