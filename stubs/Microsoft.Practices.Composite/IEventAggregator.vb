' Stand-in for the event aggregator interface named by this namespace. The program hands it to
' PFDManager.UpdateNodeForUnitOperation and never calls it, so it has no members.
Namespace Microsoft.Practices.Composite.Events

    Public Interface IEventAggregator
    End Interface

End Namespace
