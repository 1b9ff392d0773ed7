using Xunit;
public class SmokeCs { [Fact] public void Runs() { Assert.True(typeof(PWID.IPACTwareDescriptor).IsAssignableFrom(typeof(PWID.IPACTwareProjectNode))); } }
