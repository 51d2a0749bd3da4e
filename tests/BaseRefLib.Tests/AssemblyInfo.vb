' The tests share the SBOTools connection (SBOTools.SBOcomp): they run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
