using System;

namespace GalmeTo
{
    /// <summary>
    /// The bits of the options word that CRenvaZaDatabase.GetDbOptions builds and that
    /// CRenvaZaInstance.ChangeDBAttribute reads back: one bit per on/off option, and the two-bit
    /// fields page verify (0xC0000), recovery model (0x1800000) and user access (0x6000000) with
    /// ChangeDBAttribute's codes.
    /// </summary>
    public enum dbOptEnums : ulong
    {
        eAnsiNullDefaultOn = 0x1,
        eAnsiNullEnabled = 0x2,
        eAnsiPadEnabled = 0x4,
        eAnsiWarnEnabled = 0x8,
        eArithAbortEnabled = 0x10,
        eAutoCloseOn = 0x20,
        eAutoCreateStatsOn = 0x40,
        eAutoShrinkOn = 0x80,
        eAutoUpdateStatsOn = 0x100,
        eAutoUpdateAsyncOn = 0x200,
        eBrokerEnabled = 0x400,
        eCloseCsrCommitOn = 0x800,
        eConcatNullOn = 0x1000,
        eDbOwnChainOn = 0x2000,
        eDateCorrelOptOn = 0x4000,
        eParamForced = 0x8000,
        // ChangeDBAttribute never reads this bit.
        eLocalCsrDefaultOn = 0x10000,
        eNumRoundAbortOn = 0x20000,
        // Page verify: 01 Checksum, 10 None, 11 TornPage.
        ePageVerifyChecksum = 0x40000,
        ePageVerifyNone = 0x80000,
        ePageVerifyTornpage = 0xC0000,
        eQuotedIdentifierOn = 0x100000,
        eReadOnlyOn = 0x200000,
        eRecursiveTrigOn = 0x400000,
        // Recovery model: 01 Full, 10 BulkLogged, 11 Simple.
        eRecoveryModeFull = 0x800000,
        eRecoveryModeBulkLogged = 0x1000000,
        eRecoveryModeSimple = 0x1800000,
        // User access: 01 Multiple, 10 Restricted, 11 Single.
        ePageVerifyMultiUser = 0x2000000,
        ePageVerifyRestrictUser = 0x4000000,
        ePageVerifySingleUser = 0x6000000,
    }
}
