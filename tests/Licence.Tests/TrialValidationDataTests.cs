/*
 * Exercises the verification-code state held by the wizard data. It covers how six digit fields
 * join into one code, when that code counts as entered, how the resend counter wraps, and when a
 * sent code counts as expired.
 */
using System;
using resourcesGui.WelvidexLicenseWizard;
using Xunit;

namespace Licence.Tests
{
    // Job 7 (019 trial wizard): the code state behind the six digit boxes.
    public class TrialValidationDataTests
    {
        [Fact]
        public void CodeCountsAsEnteredOnlyWithSixDigitsAndNoLockout()
        {
            TrialValidationData code = new LicenseWizardData().TrialValidationData;
            // The null third digit is skipped when joining, so the code has five characters,
            // 12456, and does not count as entered.
            code.CodeDigit1 = "1"; code.CodeDigit2 = "2"; code.CodeDigit3 = null;
            code.CodeDigit4 = "4"; code.CodeDigit5 = "5"; code.CodeDigit6 = "6";
            Assert.Equal("12456", code.TrialVerificationCode);
            Assert.False(code.IsCodeEntered);

            code.CodeDigit3 = "3";
            Assert.Equal("123456", code.TrialVerificationCode);
            Assert.True(code.IsCodeEntered);

            // An active failed-attempts countdown blocks entry even when all six digits are
            // present.
            code.IsFailedAttemptsCountdownActive = true;
            Assert.False(code.IsCodeEntered);
            code.IsFailedAttemptsCountdownActive = false;

            code.ResetAllDigits();
            Assert.Equal(string.Empty, code.TrialVerificationCode);
            Assert.False(code.IsCodeEntered);
        }

        [Fact]
        public void ThirdResendWrapsAndAsksToVerifyTheEmail_AndCodeExpiresOnlyOnceSent()
        {
            TrialValidationData code = new LicenseWizardData().TrialValidationData;
            code.ResendCount = 1;
            code.ResendCount = 2;
            Assert.Equal(2, code.ResendCount);
            Assert.False(code.ShowVerifyEmailMessage);
            // A value of 3 wraps to 0 and raises the verify-email message, while 1 and 2 are
            // stored as given.
            code.ResendCount = 3;
            Assert.Equal(0, code.ResendCount);
            Assert.True(code.ShowVerifyEmailMessage);

            // A past expiration time reports expired only after IsCodeSent becomes true.
            code.codeExpirationTime = DateTime.Now.AddMinutes(-1);
            Assert.False(code.IsTrialCodeExpired);
            code.IsCodeSent = true;
            Assert.True(code.IsTrialCodeExpired);
            code.codeExpirationTime = DateTime.Now.AddMinutes(code.CodeExpirationMinutes);
            Assert.False(code.IsTrialCodeExpired);
        }
    }
}
