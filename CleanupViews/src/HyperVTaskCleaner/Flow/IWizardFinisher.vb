' Declares one parameterless Finish method for completing the wizard.
Namespace HyperVTaskCleaner.Flow
Friend Interface IWizardFinisher
    Sub Finish()
End Interface
End Namespace
