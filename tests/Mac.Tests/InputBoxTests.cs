using LibLorbetoMac;

// The host stand-in is one application per process: its tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Mac.Tests
{
	public class InputBoxTests
	{
		[Theory]
		[InlineData("set txtEntry typed words\nclick cmdOk_Clicked", "typed words")]
		[InlineData("set txtEntry typed words\nclick cmdCancel_Clicked", "")]
		[InlineData("set txtEntry typed words\nclose", "")]
		public void InputBoxReturnsTypedTextOrEmptyOnCancel(string events, string expected)
		{
			var shown = Driver.Type(events);

			string result = modGlobals.InputBox("Your name?", "Who", "default");

			Assert.Equal(expected, result);
			Assert.Contains("window: Who", shown.ToString());
		}
	}
}
