using System.IO;
using System.Xml;
using Xunit;

namespace WebTests
{
	/// <summary>
	/// The XmlTemplate.Web.Controls (005) example application, through the host.
	/// </summary>
	[Collection("host")]
	public class ExampleTests
	{
		[Fact]
		public void ExamplePageComesBackInItsTemplate()
		{
			string page = Host.Get("/example/");
			XmlDocument html = new XmlDocument();
			html.LoadXml(page);

			Assert.Equal("XmlTemplate example", html.SelectSingleNode("/html/head/title").InnerText);
			Assert.NotNull(html.SelectSingleNode("/html/head/meta[@name='description']"));
			Assert.NotNull(html.SelectSingleNode("/html/head/link[@href='example.css']"));
			Assert.NotNull(html.SelectSingleNode("/html/head/script[@src='example.js']"));
			Assert.Equal("example", ((XmlElement)html.SelectSingleNode("/html/body")).GetAttribute("id"));
			Assert.NotNull(html.SelectSingleNode("/html/body/form[@id='pageForm']/span[@id='lblWelcome']"));
			// What the nested place holders hold stays in them, and the footer after them stays in the body.
			Assert.NotNull(html.SelectSingleNode("/html/body/div[@class='side']/p[@class='headlines']"));
			Assert.Equal("footerexample", html.SelectSingleNode("/html/body/*[last()]").InnerText);
		}

		[Fact]
		public void TemplateWithoutAContentPlaceHolderGivesTheTemplateError()
		{
			string template = Path.Combine(Host.Root, "005_XmlTemplateWebControls", "example", "TestNoContent.xml");
			try
			{
				File.WriteAllText(template, "<html xmlns:t=\"http://www.syrivo.net/templates\"><head><title>x</title></head><body><form><t:PlaceHolder id=\"Other\" /></form></body></html>");
				Assert.Contains("Template Error: You must add a PlaceHolder tag with an id of &quot;Content&quot;", Host.Get("/example/?XmlTemplate=TestNoContent.xml"));
			}
			finally
			{
				File.Delete(template);
			}
		}
	}
}
