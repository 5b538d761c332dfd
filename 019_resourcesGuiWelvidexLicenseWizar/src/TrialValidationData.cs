/*
 * Holds the bindable state for entering a six-digit trial verification code. Each digit setter
 * rebuilds the joined TrialVerificationCode, and IsCodeEntered is derived from that code and the
 * failed-attempts countdown flag. ResendCount wraps back to zero on its third resend and turns on
 * the verify-email hint. The Str properties fetch display text through the wizard data's Translate
 * call, with an English fallback. The timer and expiration fields are public, and nothing in this
 * class starts, stops or assigns them.
 */
using Welvidex.CentralLicense.Common.Enums;
using Welvidex.CentralLicense.Common.Helpers;
using System;
using System.Windows.Threading;

namespace resourcesGui.WelvidexLicenseWizard
{
    public class TrialValidationData : DataContextBase
    {
        /// <summary>
        /// Used only by the Str properties; when it is null, their ?. calls make them return null.
        /// </summary>
        private LicenseWizardData licenseWizardData;

        public TrialValidationData(LicenseWizardData licenseWizardData)
        {
            this.licenseWizardData = licenseWizardData;

        }

        /// <summary>
        /// The six backing fields start empty, so the joined code and IsCodeEntered begin as empty
        /// and false.
        /// </summary>
        string codeDigit1 = string.Empty;
        string codeDigit2 = string.Empty;
        string codeDigit3 = string.Empty;
        string codeDigit4 = string.Empty;
        string codeDigit5 = string.Empty;
        string codeDigit6 = string.Empty;
        /// <summary>
        /// Every digit setter follows the same order: store the value, announce it, then rebuild
        /// the joined code, so TrialVerificationCode always matches the current six fields.
        /// </summary>
        public string CodeDigit1
        {
            get => codeDigit1;
            set
            {
                codeDigit1 = value;
                FirePropertyChanged(nameof(CodeDigit1));
                UpdateFullVerificationCode();
            }
        }

        public string CodeDigit2
        {
            get => codeDigit2;
            set
            {
                codeDigit2 = value;
                FirePropertyChanged(nameof(CodeDigit2));
                UpdateFullVerificationCode();
            }
        }

        public string CodeDigit3
        {
            get => codeDigit3;
            set
            {
                codeDigit3 = value;
                FirePropertyChanged(nameof(CodeDigit3));
                UpdateFullVerificationCode();
            }
        }
        public string CodeDigit4
        {
            get => codeDigit4;
            set
            {
                codeDigit4 = value;
                FirePropertyChanged(nameof(CodeDigit4));
                UpdateFullVerificationCode();
            }
        }
        public string CodeDigit5
        {
            get => codeDigit5;
            set
            {
                codeDigit5 = value;
                FirePropertyChanged(nameof(CodeDigit5));
                UpdateFullVerificationCode();
            }
        }
        public string CodeDigit6
        {
            get => codeDigit6;
            set
            {
                codeDigit6 = value;
                FirePropertyChanged(nameof(CodeDigit6));
                UpdateFullVerificationCode();
            }
        }

        /// <summary>
        /// Joins the six digits in order, treating null as empty. For example,
        /// "1","2","","4","5","6" gives "12456", which has length 5, so IsCodeEntered stays false.
        /// The TrialVerificationCode setter then trims the result and raises both names, and the
        /// two calls here raise them once more.
        /// </summary>
        private void UpdateFullVerificationCode()
        {
            TrialVerificationCode = (CodeDigit1 ?? string.Empty)
                + (CodeDigit2 ?? string.Empty)
                + (CodeDigit3 ?? string.Empty)
                + (CodeDigit4 ?? string.Empty)
                + (CodeDigit5 ?? string.Empty)
                + (CodeDigit6 ?? string.Empty);
            FirePropertyChanged(nameof(TrialVerificationCode));
            FirePropertyChanged(nameof(IsCodeEntered));
        }

        /// <summary>
        /// Each assignment goes through its setter, which already announces the digit and rebuilds
        /// the code. After the explicit notifications and the final rebuild, all six digits and
        /// TrialVerificationCode are empty and IsCodeEntered reads false.
        /// </summary>
        public void ResetAllDigits()
        {
            CodeDigit1 = string.Empty;
            CodeDigit2 = string.Empty;
            CodeDigit3 = string.Empty;
            CodeDigit4 = string.Empty;
            CodeDigit5 = string.Empty;
            CodeDigit6 = string.Empty;
            FirePropertyChanged(nameof(CodeDigit1));
            FirePropertyChanged(nameof(CodeDigit2));
            FirePropertyChanged(nameof(CodeDigit3));
            FirePropertyChanged(nameof(CodeDigit4));
            FirePropertyChanged(nameof(CodeDigit5));
            FirePropertyChanged(nameof(CodeDigit6));
            UpdateFullVerificationCode();
        }


        /// <summary>
        /// A plain counter with change notification; no limit or lockout is applied here.
        /// </summary>
        int failedAttempts = 0;
        public int FailedAttempts
        {
            get { return failedAttempts; }
            set
            {
                failedAttempts = value;
                FirePropertyChanged(nameof(FailedAttempts));
            }
        }

        int resendCount = 0;
        /// <summary>
        /// A value of 3 or more is not stored. Instead the counter drops to 0 and
        /// ShowVerifyEmailMessage turns on. For example, setting 3 when the count is 2 stores 0 and
        /// shows the hint. This setter never turns the hint back off.
        /// </summary>
        public int ResendCount
        {
            get { return resendCount; }
            set
            {
                if (value >= 3)
                {
                    resendCount = 0;
                    ShowVerifyEmailMessage = true;
                }
                else
                {
                    resendCount = value;
                }
                FirePropertyChanged(nameof(ResendCount));
            }
        }

        bool showVerifyEmailMessage;
        public bool ShowVerifyEmailMessage
        {
            get { return showVerifyEmailMessage; }
            set
            {
                showVerifyEmailMessage = value;
                FirePropertyChanged(nameof(ShowVerifyEmailMessage));
            }
        }


        /// <summary>
        /// Starts true, so input is enabled until something sets it otherwise.
        /// </summary>
        bool isInputEnabled = true;
        public bool IsInputEnabled
        {
            get { return isInputEnabled; }
            set
            {
                isInputEnabled = value;
                FirePropertyChanged(nameof(IsInputEnabled));
            }
        }
        /// <summary>
        /// IsCodeEntered reads this flag, but this setter raises only its own name, so bindings on
        /// IsCodeEntered re-evaluate only when the code text next changes.
        /// </summary>
        bool isFailedAttemptsCountdownActive = false;
        public bool IsFailedAttemptsCountdownActive
        {
            get { return isFailedAttemptsCountdownActive; }
            set
            {
                isFailedAttemptsCountdownActive = value;
                FirePropertyChanged(nameof(IsFailedAttemptsCountdownActive));
            }
        }

        /// <summary>
        /// Display text for the countdown, starting at "05:00"; it is stored as a string and not
        /// parsed here.
        /// </summary>
        string failedAttemptsCountdownTime = "05:00";
        public string FailedAttemptsCountdownTime
        {
            get { return failedAttemptsCountdownTime; }
            set
            {
                failedAttemptsCountdownTime = value;
                FirePropertyChanged(nameof(FailedAttemptsCountdownTime));
            }
        }
        /// <summary>
        /// Each Str property is computed on every read from a string id plus English fallback text,
        /// and raises no change notification.
        /// </summary>
        public string StrTooManyFailedAttempts { get { return licenseWizardData?.Translate(TranslatableStringIds.TooManyFailedAttempts, "Too many failed attempts. Please wait 5 minutes before trying again."); } }

        public string StrTrialEvaluationFailed { get { return licenseWizardData?.Translate(TranslatableStringIds.TrialEvaluationFailed, "Something went wrong, please verify your data and try again."); } }
        public string StrIncorrectTrialVerificationCode { get { return licenseWizardData?.Translate(TranslatableStringIds.IncorrectCode, "Incorrect code. Please check and try again."); } }
        public string StrExpiredCode { get { return licenseWizardData?.Translate(TranslatableStringIds.ExpiredCode, "This code has expired. Please request a new one."); } }

        public string StrTrialCodeVerificationForm { get { return licenseWizardData?.Translate(TranslatableStringIds.CodeVerificationForm, "Security Code Verification"); } }
        public string StrResendTheCodeIn { get { return licenseWizardData?.Translate(TranslatableStringIds.ResendCodeIn, "Didn't receive code? Resend the code in"); } }
        public string StrResendTheCode { get { return licenseWizardData?.Translate(TranslatableStringIds.ResendCode, "Didn't receive code? Resend the code"); } }
        public string StrEnterSecurityCode { get { return licenseWizardData?.Translate(TranslatableStringIds.EnterSecurityCode, "Enter Security Code"); } }
        public string StrFailedAttemptsRetry { get { return licenseWizardData?.Translate(TranslatableStringIds.FailedAttempts, "Try again in"); } }
        public string StrResendCode { get { return licenseWizardData?.Translate(TranslatableStringIds.JustResendCode, "Resend Code"); } }
        public string StrEnterCode { get { return licenseWizardData?.Translate(TranslatableStringIds.PleaseEnterCode, "Please enter the code below to activate your trial. If you don't see the email,"); } }
        public string StrCheckSpamFolder { get { return licenseWizardData?.Translate(TranslatableStringIds.CheckSpamFolder, "check your spam folder."); } }
        public string StrVerifyEmail { get { return licenseWizardData?.Translate(TranslatableStringIds.VerifyEmail, "If you still haven't received the code, you can go back and verify your email address."); } }
        public string StrPaste { get { return licenseWizardData?.Translate(TranslatableStringIds.Paste, "Paste"); } }

        string noCode = string.Empty;
        public string NoCode
        {
            get { return noCode; }
            set
            {
                noCode = value;
                FirePropertyChanged(nameof(NoCode));
            }
        }

        /// <summary>
        /// Starts false, so resending is off until it is set.
        /// </summary>
        bool canResendCode = false;

        public bool CanResendCode
        {
            get { return canResendCode; }
            set
            {
                canResendCode = value;
                FirePropertyChanged(nameof(CanResendCode));
            }
        }

        string trialVerificationCode = string.Empty;
        public string TrialVerificationCode
        {
            get { return trialVerificationCode; }
            set
            {
                // Trims surrounding whitespace and turns null into empty, so " 123456 " is stored
                // as "123456". It then announces IsCodeEntered as well, because that value depends
                // on this code.
                trialVerificationCode = value?.Trim() ?? string.Empty;
                FirePropertiesChanged(nameof(TrialVerificationCode), nameof(IsCodeEntered));
            }
        }

        /// <summary>
        /// Starts at 30; this class only stores and announces the value and never counts it down.
        /// </summary>
        int remainingSeconds = 30;
        public int RemainingSeconds
        {
            get { return remainingSeconds; }
            set
            {
                remainingSeconds = value;
                FirePropertyChanged(nameof(RemainingSeconds));
            }
        }

        /// <summary>
        /// Starts at 15. IsTrialCodeExpired does not read it; that check compares against
        /// codeExpirationTime.
        /// </summary>
        int codeExpirationMinutes = 15;
        public int CodeExpirationMinutes
        {
            get { return codeExpirationMinutes; }
            set
            {
                codeExpirationMinutes = value;
                FirePropertyChanged(nameof(CodeExpirationMinutes));
            }
        }

        bool isCodeSent = false;
        public bool IsCodeSent
        {
            get { return isCodeSent; }
            set
            {
                isCodeSent = value;
                FirePropertyChanged(nameof(IsCodeSent));
            }
        }

        TimeSpan failedAttemptsRemainingTime;
        public TimeSpan FailedAttemptsRemainingTime
        {
            get { return failedAttemptsRemainingTime; }
            set
            {
                failedAttemptsRemainingTime = value;
                FirePropertyChanged(nameof(FailedAttemptsRemainingTime));
            }
        }

        /// <summary>
        /// Recomputed on every read; the field only keeps the last result. "12345" gives false, and
        /// "123456" gives true unless the failed-attempts countdown is active. The code's
        /// characters are not checked here.
        /// </summary>
        bool isCodeEntered = false;
        public bool IsCodeEntered
        {
            get
            {
                isCodeEntered = !string.IsNullOrEmpty(TrialVerificationCode)
                 && TrialVerificationCode.Length == 6
                 && !IsFailedAttemptsCountdownActive;
                return isCodeEntered;
            }
        }

        /// <summary>
        /// Public timer fields; no code in this class creates, starts or stops either one.
        /// </summary>
        public DispatcherTimer resendCodeTimer;

        public DispatcherTimer failedAttemtpsTimer;

        /// <summary>
        /// Holds DateTime.MinValue until assigned, and is compared against local DateTime.Now.
        /// </summary>
        public DateTime codeExpirationTime;

        /// <summary>
        /// False while no code has been sent; after that, true once the local clock passes
        /// codeExpirationTime.
        /// </summary>
        public bool IsTrialCodeExpired
        {
            get
            {
                return IsCodeSent && DateTime.Now > codeExpirationTime;
            }
        }
    }
}
