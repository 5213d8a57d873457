/*
 * Server form whose Content setter stores a placeholder and appends it as a child control.
 */
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

namespace XmlTemplate.Web.Controls
{
	public class BaseForm : HtmlForm
	{
		private PlaceHolder _Content;

		public PlaceHolder Content
		{
			get { return _Content; }
			set 
			{
				_Content = value;
				this.Controls.Add(value);
			}
		}
	}
}
