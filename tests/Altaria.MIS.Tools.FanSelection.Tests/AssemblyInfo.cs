using Xunit;

// WorkingDirectory and Core's working values are process-wide, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
