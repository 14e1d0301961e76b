using System;
using System.Collections.Generic;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using Xunit;

namespace HomeSeer.PluginSdk.Tests
{
    public class JuiPageTests
    {
        private static Page BuildConfigPage()
        {
            var row = new GridRow { VerticalAlignment = EVerticalAlignment.Middle };
            row.AddItem(new InputView("param-value", "Value", "42", EInputType.Number), EColSize.Six);
            row.AddItem(new SelectListView("param-size", "Size", new List<string> { "1 byte", "2 bytes" }, new List<string> { "1", "2" },
                ESelectListType.DropDown, 1) { UseOptionKeyAsSelectionValue = true });
            var grid = new GridView("params", "<b>Parameters</b>");
            grid.AddRow(row);
            return PageFactory.CreateDeviceConfigPage("dev-config", "Device")
                .WithView(new LabelView("help", "", "Use <these> settings"))
                .WithView(new ToggleView("read", "Read back", true))
                .WithView(new TimeSpanView("wake", "Wake-up", TimeSpan.FromMinutes(90)))
                .WithView(grid)
                .Page;
        }

        [Fact]
        public void PageSurvivesJsonRoundTripWithItsViewTypesAndValues()
        {
            var back = Page.FromJsonString(BuildConfigPage().ToJsonString());

            Assert.Equal(EPageType.DeviceConfig, back.Type);
            Assert.Equal("Use <these> settings", back.GetViewById<LabelView>("help").Value);
            Assert.True(back.GetViewById<ToggleView>("read").IsEnabled);
            Assert.Equal(TimeSpan.FromMinutes(90), back.GetViewById<TimeSpanView>("wake").Value);
            // Views inside a grid are found by id as well.
            Assert.Equal("42", back.GetViewById("param-value").GetStringValue());
            var size = back.GetViewById<SelectListView>("param-size");
            Assert.Equal("2", size.GetStringValue());
            Assert.Equal("2 bytes", size.GetSelectedOption());
            Assert.Equal(EVerticalAlignment.Middle, back.GetViewById<GridView>("params").Rows[0].VerticalAlignment);
        }

        [Fact]
        public void SettingsRenderAsHtmlWithEncodedValues()
        {
            var settings = new SettingsCollection();
            settings.Add(BuildConfigPage());
            var html = SettingsCollection.FromJsonString(settings.ToJsonString()).ToHtml();

            Assert.Contains("Use &lt;these&gt; settings", html);
            Assert.Contains("<input type=\"number\" class=\"form-control\" id=\"param-value\" name=\"param-value\" value=\"42\">", html);
            Assert.Contains("<option value=\"2\" selected>2 bytes</option>", html);
            Assert.Contains("id=\"read\" name=\"read\" checked", html);
            Assert.Contains("<b>Parameters</b>", html);
        }

        [Fact]
        public void ViewDeltaCarriesThePostedValueAndRejectsBadOnes()
        {
            var original = BuildConfigPage();
            var delta = Page.Factory.CreateDeviceConfigPage("dev-config", "changes");
            delta.AddViewDelta(original.GetViewById("param-value"), "7");
            delta.AddViewDelta(original.GetViewById("read"), "false");

            var back = Page.FromJsonString(delta.ToJsonString());
            Assert.Equal("7", back.GetViewById<InputView>("param-value").Value);
            Assert.False(back.GetViewById<ToggleView>("read").IsEnabled);
            Assert.Equal("42", original.GetViewById<InputView>("param-value").Value);
            Assert.Throws<FormatException>(() => delta.AddViewDelta(original.GetViewById("param-value"), "seven"));
        }
    }
}
