using System;
using System.Drawing;
using ConverterDLL;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ConverterTests
{
	[Fact]
	public void Smoke()
	{
		int err = -1;
		using (Converter c = new Converter(ref err))
			Assert.Equal(0, err);
	}
}
