' Declares the numbered station exclamation parameters, from blockade trigger to low energy.
Partial Module module_Station

    Enum exclamationParameter
        blockadeTrigger = 0 'Blockadetrigger
        qualityBuy = 1
        qualityBuyMin = 2
        qualitySell = 3
        qualitySellMax = 4
        workforce = 5
        lowEnergy = 6
    End Enum

End Module
