using Xunit;

// Grasshopper.Instances (active canvas, component server) is process-wide, as in the host.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
