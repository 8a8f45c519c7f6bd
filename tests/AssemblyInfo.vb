' The log queue and the validator's login caches are process-wide, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
