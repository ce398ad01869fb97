' The game's parts live in one global module, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
