using Xunit;

namespace Net.Talnotra.Tools.Wpf.Api.Tests
{
	public class AeroGlassTests
	{
		[Fact]
		public void IsAeroEnabledIsFalseWithoutDwmApi()
		{
			// DwmApi.dll can't be loaded on this machine.
			Assert.False(AeroGlass.IsAeroEnabled());
		}
	}
}
