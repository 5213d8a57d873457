/*
 * Fetches pages of the example application through the shared Host and parses the markup as XML to
 * check where the template put each part. Templates written during a test are deleted in finally,
 * so other tests see the folder unchanged.
 */
using System.IO;
using System.Xml;
using Xunit;

namespace WebTests
{
	/// <summary>
	/// The XmlTemplate.Web.Controls example application, through the host.
	/// </summary>
	[Collection("host")]
	public class ExampleTests
	{
		[Fact]
		public void ExamplePageComesBackInItsTemplate()
		{
			string page = Host.Get("/example/");
			XmlDocument html = new XmlDocument();
			// LoadXml fails unless the response is well-formed, so the template's literal output
			// must nest correctly.
			html.LoadXml(page);

			Assert.Equal("XmlTemplate example", html.SelectSingleNode("/html/head/title").InnerText);
			// Meta, link and script are the kinds of entry OnPreRender appends to the head's
			// Custom place holder.
			Assert.NotNull(html.SelectSingleNode("/html/head/meta[@name='description']"));
			Assert.NotNull(html.SelectSingleNode("/html/head/link[@href='example.css']"));
			Assert.NotNull(html.SelectSingleNode("/html/head/script[@src='example.js']"));
			Assert.Equal("example", ((XmlElement)html.SelectSingleNode("/html/body")).GetAttribute("id"));
			// Expects the page's own label inside the template's form, named pageForm.
			Assert.NotNull(html.SelectSingleNode("/html/body/form[@id='pageForm']/span[@id='lblWelcome']"));
			// What the nested place holders hold stays in them, and the footer after them stays in the body.
			Assert.NotNull(html.SelectSingleNode("/html/body/div[@class='side']/p[@class='headlines']"));
			Assert.Equal("footerexample", html.SelectSingleNode("/html/body/*[last()]").InnerText);
		}

		[Fact]
		public void TemplateWithoutAContentPlaceHolderGivesTheTemplateError()
		{
			// Written inside the Templates folder so the constructor's folder check keeps it.
			string template = Path.Combine(Host.Root, "XmlTemplate.Web.Controls", "example", "Templates", "TestNoContent.xml");
			try
			{
				File.WriteAllText(template, "<html xmlns:t=\"http://www.syrivo.net/templates\"><head><title>x</title></head><body><form><t:PlaceHolder id=\"Other\" /></form></body></html>");
				// The error page shows the exception message with its quotes encoded as &quot;.
				Assert.Contains("Template Error: You must add a PlaceHolder tag with an id of &quot;Content&quot;", Host.Get("/example/?XmlTemplate=Templates/TestNoContent.xml"));
			}
			finally
			{
				File.Delete(template);
			}
		}

		[Fact]
		public void RequestedTemplateMayHaveNoHeadAndEndTagsButMustBeInTheTemplatesFolder()
		{
			string example = Path.Combine(Host.Root, "XmlTemplate.Web.Controls", "example");
			// No head element, a user control nested in a second place holder, and a paragraph
			// after it in the body.
			string text = "<html xmlns:t=\"http://www.syrivo.net/templates\"><body class=\"nohead\"><form><t:PlaceHolder id=\"Content\"></t:PlaceHolder><p>in form</p></form>"
				+ "<t:PlaceHolder id=\"side\"><t:UserControl id=\"headlines\" src=\"~/Headlines.ascx\"></t:UserControl></t:PlaceHolder><p>after</p></body></html>";
			try
			{
				File.WriteAllText(Path.Combine(example, "Templates", "TestNoHead.xml"), text);
				XmlDocument html = new XmlDocument();
				html.LoadXml(Host.Get("/example/?XmlTemplate=Templates/TestNoHead.xml"));
				// The title and stylesheet still appear because the body creates a head for the
				// page's values.
				Assert.Equal("XmlTemplate example", html.SelectSingleNode("/html/head/title").InnerText);
				Assert.NotNull(html.SelectSingleNode("/html/head/link[@href='example.css']"));
				Assert.NotNull(html.SelectSingleNode("/html/body/form/p[.='in form']"));
				Assert.NotNull(html.SelectSingleNode("/html/body/p[@class='headlines']"));
				Assert.Equal("after", html.SelectSingleNode("/html/body/*[last()]").InnerText);

				// The same template outside Templates is rejected, so the default template
				// answers, recognizable by its body class.
				File.WriteAllText(Path.Combine(example, "TestOutside.xml"), text);
				Assert.Contains("<body class=\"example\"", Host.Get("/example/?XmlTemplate=TestOutside.xml"));
			}
			finally
			{
				File.Delete(Path.Combine(example, "Templates", "TestNoHead.xml"));
				File.Delete(Path.Combine(example, "TestOutside.xml"));
			}
		}
	}
}
