using PrintThread.Core;

namespace PrintThread.Tests;

public class ThreadWorkflowTests
{
    [Fact]
    public void Unlicensed_call_is_refused()
    {
        var workflow = new ThreadWorkflow(new MissingThreadEngine(), null!);
        Assert.Throws<InvalidOperationException>(() => workflow.Execute(new ThreadRequest("a.ipt", "b.ipt", null, ThreadSide.External, 0.1, ["x"]), false));
    }
}
